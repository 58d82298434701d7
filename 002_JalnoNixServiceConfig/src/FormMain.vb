' Provides the Windows Forms front end that installs, starts, stops and removes the
' JalnoNixService Windows service and edits the jobs it runs, all through keys under
' HKLM\SYSTEM\CurrentControlSet\Services\JalnoNixService. The job list lives as values under the
' Jobs subkey, each mapping a job's base file name to its full path. Each job's schedule, run
' state and progress live in a subkey named by that base name. Load reads the settings and fills
' the list view from the registry, and a heartbeat timer then calls ServiceStatusUpdate, which
' sets the buttons from the service state and refreshes every row's status columns. Selecting a
' row loads its settings into the editing controls, and saving writes them back and marks the job
' for restart, while the Start and Stop buttons hand the service calls to background workers.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Public Class FormMain

    ''' <summary>
    ''' Holds the web service address read from or written to the service key. An empty string means
    ''' none is configured, so the Start button skips the availability check and relies on the job
    ''' list alone.
    ''' </summary>
    Private sWebURL As String = String.Empty
    ''' <summary>
    ''' Polling interval handed to the web service dialog. The value 5 stays in force when the
    ''' registry has no PollingInterval value.
    ''' </summary>
    Private iPollingInterval As Integer = 5
    ''' <summary>
    ''' Set by ServiceStop and cleared by ServiceStatusUpdate once the process is gone. While the
    ''' service is still running after a stop request, the status bar therefore reads "Finishing
    ''' Batches" instead of "Running".
    ''' </summary>
    Public ServiceStopRequested As Boolean = False
    ''' <summary>
    ''' Set when a drag and drop has moved a row.
    ''' </summary>
    Private IsJobListSorted As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so that assigning a new worker to the field attaches the DoWork handler
    ''' below. The Start and Stop buttons must assign the field before calling RunWorkerAsync.
    ''' </summary>
    Private WithEvents bgwServiceStart As System.ComponentModel.BackgroundWorker
    Private WithEvents bgwServiceStop As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Stores the window bounds and every column width in user settings. Load applies each stored
    ''' value again only when it is above zero.
    ''' </summary>
    Private Sub FormMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        My.Settings.Width = Me.Width
        My.Settings.Height = Me.Height
        My.Settings.StatusWidth = ColumnJobStatus.Width
        My.Settings.FilePathWidth = ColumnJobFilePath.Width
        My.Settings.StepWidth = ColumnJobStep.Width
        My.Settings.BatchWidth = ColumnJobBatch.Width
        My.Settings.LastRunWidth = ColumnJobLastRun.Width
        My.Settings.PIDWidth = ColumnJobPID.Width
        My.Settings.Left = Me.Left
        My.Settings.Top = Me.Top

        ' The Jobs key is rewritten only after a drag has reordered rows, so an ordinary close
        ' leaves the registry list untouched.
        If IsJobListSorted Then
            SaveJobsOrder()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the Jobs key so its values follow the list view's row order, one value per row,
    ''' named by the file's base name and holding the full path. GetJobs and JobCheck enumerate
    ''' these values, so the new order shows on the next load.
    ''' </summary>
    Private Sub SaveJobsOrder()
        Dim jobKey As Microsoft.Win32.RegistryKey
        Dim listItem As ListViewItem

        Try
            ' The service key is opened writable because the Jobs subkey below it is deleted and
            ' created again.
            jobKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService", True)
            If jobKey IsNot Nothing Then
                ' Deleting first drops both the old order and the values for jobs no longer in the
                ' list.
                jobKey.DeleteSubKey("Jobs")
            End If

            jobKey.CreateSubKey("Jobs")
            jobKey.Close()
            ' Reopened writable because the key returned by CreateSubKey is not kept.
            jobKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True)

            If jobKey IsNot Nothing Then
                ' Example: a row with path C:\Jobs\Daily.sic becomes the value "Daily" =
                ' "C:\Jobs\Daily.sic".
                For Each listItem In Me.ListViewJobFiles.Items
                    jobKey.SetValue(
                        Path.GetFileNameWithoutExtension(listItem.SubItems(1).Text),
                        listItem.SubItems(1).Text
                    )
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the service settings, puts the controls into a known disabled state, fills the job
    ''' list and restores the saved layout, then handles the /u and /s command-line switches.
    ''' ServiceStatusUpdate runs here before GetJobs, so at that point only the buttons are set, and
    ''' rows get their status on the first timer tick.
    ''' </summary>
    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The icon file is optional; without it the designer icon stays.
        If File.Exists(My.Application.Info.DirectoryPath & "\Logo.ico") Then
            Me.Icon = New System.Drawing.Icon(My.Application.Info.DirectoryPath & "\Logo.ico")
        End If
        ' Registry.GetValue returns Nothing both when the key is missing and when the value is
        ' missing with a default of Nothing, so this test also covers a service that is not
        ' installed.
        If Not My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WebService", Nothing) Is Nothing Then
            sWebURL = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WebService", RegistryValueKind.String))
        End If
        If Not My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "PollingInterval", Nothing) Is Nothing Then
            iPollingInterval = CInt(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "PollingInterval", RegistryValueKind.DWord))
        End If
        If Not My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "DisplayRefreshRate", Nothing) Is Nothing Then
            Dim iTimerInterval As Integer
            ' Example: a DisplayRefreshRate of 10 gives a 10000 ms heartbeat. Text that does not
            ' parse falls back to 5 seconds, and zero or a negative number leaves the designer's
            ' interval in place.
            If Not Integer.TryParse(CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "DisplayRefreshRate", Nothing)), iTimerInterval) Then
                iTimerInterval = 5
            End If
            If iTimerInterval > 0 Then
                tmrServiceHeartbeat.Interval = iTimerInterval * 1000
            End If
        End If
        ' The silver insertion mark is the drop indicator positioned by the DragOver handler.
        ListViewJobFiles.InsertionMark.Color = Color.Silver
        ServiceStatusUpdate()
        cmdStopJob.Enabled = False
        cmdRestartJob.Enabled = False
        cmdSaveChanges.Enabled = False
        cmdRemoveJobFile.Enabled = False
        cmdAddJobFile.Enabled = False
        ' Editing controls stay disabled until a row is selected.
        ButtonsSettingsDisable()
        ' The OEM name, or "JalnoNix" by default, is used in message captions throughout.
        If Not My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\Registration", "OEMIndexName", Nothing) Is Nothing Then
            strOEM = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\Registration", "OEMIndexName", Nothing).ToString
        Else
            strOEM = "JalnoNix"
        End If
        ' Image order matters: DrawItem picks the image by item index, so account item 0 is drawn
        ' with the shield and item 1 with the user image.
        ImageList1.Images.Add(My.Resources.shield)
        ImageList1.Images.Add(My.Resources.user)
        ' Switches off the Windows Forms cross-thread check for every control, so code running on
        ' the background workers is not stopped for touching controls.
        CheckForIllegalCrossThreadCalls = False
        ' Setting SelectedIndex raises SelectedIndexChanged, which calls UpdateFrequencyDisplay;
        ' that returns at once because the list is still empty.
        ddlDailyUnits.SelectedIndex = 0
        ddlFrequency.SelectedIndex = 0
        ButtonsSettingsDisable()
        ' The heartbeat starts only after the controls and strOEM are set, because each tick calls
        ' ServiceStatusUpdate.
        tmrServiceHeartbeat.Enabled = True
        ServiceAccountCheck()
        ' GetJobs adds one row for each value under the Jobs key.
        GetJobs()

        ' Example: a saved width of 800 on a 1920-pixel working area gives Left = (1920 - 800) / 2
        ' = 560. A saved Left above zero then replaces this centring.
        If My.Settings.Width > 0 Then
            Me.Width = My.Settings.Width
            Me.Left = CInt((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2)
        End If

        If My.Settings.Height > 0 Then
            Me.Height = My.Settings.Height
            Me.Top = CInt((Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2)
        End If

        If My.Settings.BatchWidth > 0 Then
            ColumnJobBatch.Width = My.Settings.BatchWidth
        End If

        If My.Settings.StatusWidth > 0 Then
            ColumnJobStatus.Width = My.Settings.StatusWidth
        End If

        If My.Settings.FilePathWidth > 0 Then
            ColumnJobFilePath.Width = My.Settings.FilePathWidth
        End If

        If My.Settings.StepWidth > 0 Then
            ColumnJobStep.Width = My.Settings.StepWidth
        End If

        If My.Settings.LastRunWidth > 0 Then
            ColumnJobLastRun.Width = My.Settings.LastRunWidth
        End If

        If My.Settings.PIDWidth > 0 Then
            ColumnJobPID.Width = My.Settings.PIDWidth
        End If

        ' Saved positions override the centring above; a saved value of zero or less keeps the
        ' form centred.
        If My.Settings.Left > 0 Then
            Me.Left = My.Settings.Left
        End If

        If My.Settings.Top > 0 Then
            Me.Top = My.Settings.Top
        End If

        Dim I As Integer
        Dim iArg As Integer
        Try
            I = 1
            ' Later code appends "JalnoNixService.exe" with no separator, so the folder read
            ' here is expected to end in a backslash, as the default does.
            strPathInstall = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\DefaultFolders", "Install", Application.StartupPath & "\").ToString
            ' Each switch acts as soon as it is seen: "/u" or "-u" uninstalls and "/s" or "-s"
            ' stops the service, and then the form is closed. This lets the program run as a
            ' one-shot command.
            If My.Application.CommandLineArgs.Count > 0 Then
                For iArg = 0 To My.Application.CommandLineArgs.Count - 1
                    Select Case My.Application.CommandLineArgs(iArg).ToString
                        Case "/u", "-u"
                            ServiceUninstall()
                            Me.Close()
                        Case "/s", "-s"
                            ServiceStop()
                            Me.Close()
                    End Select
                Next iArg
            End If
        Catch ex As Exception
            MessageBox.Show(I & " - " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    '**********************************************************************
    'Controls the ownerdraw metrics of the install drop down list
    '**********************************************************************
    Private Sub ddlServiceAccount_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles ddlServiceAccount.DrawItem
        ' The text starts 18 px from the left, leaving room for the 16 px icon plus a 2 px margin.
        ' With no account selected (index -1) there is nothing to draw.
        If e.Index < 0 Then Exit Sub
        e.Graphics.DrawImage(ImageList1.Images(e.Index), e.Bounds.Left + 2, e.Bounds.Top)
        e.Graphics.DrawString(ddlServiceAccount.Items(e.Index).ToString, ddlServiceAccount.Font, Brushes.Black, New RectangleF(e.Bounds.X + 18, e.Bounds.Y + 2, e.Bounds.Width, e.Bounds.Height))
    End Sub

    ''' <summary>
    ''' Adds a job chosen in a file dialog. It rejects a name already in the list or a file that no
    ''' longer exists; otherwise it adds the row, registers the job and refreshes the schedule text.
    ''' </summary>
    Private Sub cmdAddJobFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddJobFile.Click
        Dim dialog As OpenFileDialog
        dialog = New OpenFileDialog

        With dialog
            ' The dialog opens in the Config folder named in the registry, or in C:\ when that
            ' value or key is missing.
            .InitialDirectory = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\Software\JalnoNix\DefaultFolders", "Config", "c:\"), String)
            .FilterIndex = 1
            .Filter = "Job Configuration Files (*.sic)|*.sic|All Files (*.*)|*.*"
            .Title = "Job Configuration File"

            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                ' JobNotInList returns False when a row already has the same file name,
                ' comparing names only and not folders. This matches the registry keys, which are
                ' named by base name.
                If JobNotInList(.FileName) = False Then
                    MessageBox.Show("Job File: " & Path.GetFileName(.FileName) & " Already Installed.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    If CheckPreIndexBatch(.FileName) = False Then
                        MessageBox.Show("Job File: " & Path.GetFileName(.FileName) & vbCrLf & "This job file is not able to run unattended. Please check the settings and try again.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        ' The new row shows Unknown with an empty Last Run and PID until the next
                        ' heartbeat fills in its status.
                        JobAddToListView("Unknown", .FileName, String.Empty, String.Empty)
                        ' JobAddNew writes both the Jobs value and the job's own subkey with
                        ' default settings.
                        JobAddNew(.FileName)
                        UpdateFrequencyDisplay()
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Disables the buttons first so nothing can be clicked during the stop and the installutil
    ''' run. ServiceAccountCheck then reselects whatever account value the registry still holds.
    ''' </summary>
    Private Sub cmdServiceUninstall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdServiceUninstall.Click
        ButtonsDisableUninstall()
        ButtonsSettingsDisable()
        ServiceUninstall()
        ServiceAccountCheck()
        ListViewJobFiles.Items.Clear()
    End Sub

    ''' <summary>
    ''' Installs the service with installutil after writing its settings. A service account must be
    ''' chosen, and JalnoNixService.exe must be in strPathInstall.
    ''' </summary>
    Private Sub cmdServiceInstall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdServiceInstall.Click
        Try
            If ddlServiceAccount.Text = "" Then
                MessageBox.Show("Please Select Service Account.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                If File.Exists(strPathInstall & "JalnoNixService.exe") Then
                    ' ServiceStartupMode is a dialog. Cancel aborts before anything is written;
                    ' otherwise its Manual radio button decides the start mode.
                    Dim StartupMode As New ServiceStartupMode
                    If StartupMode.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                        Exit Sub
                    End If

                    Dim StartupManual As Boolean
                    If StartupMode.rbManual.Checked = True Then
                        StartupManual = True
                    End If

                    ' ServiceStatusUpdate enables this button again only while the service reads
                    ' as not installed.
                    cmdServiceInstall.Enabled = False

                    ' Defaults for a fresh install: a display refresh every 5 seconds, 60 for
                    ' WaitForExitMinutes, polling every 5, and the current culture name.
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "ServiceAccount", ddlServiceAccount.Text)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "DisplayRefreshRate", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WaitForExitMinutes", 60, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "PollingInterval", 5, RegistryValueKind.DWord)
                    ' Culture records this machine's culture name, the same culture that CStr and
                    ' DateTime.Parse use for the job start dates.
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "Culture", System.Globalization.CultureInfo.CurrentCulture.Name, RegistryValueKind.String)
                    If StartupManual Then
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "ServiceStartMode", "Manual")
                    Else
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "ServiceStartMode", "Automatic")
                    End If
                    ' Shell returns without waiting for installutil. The Jobs key creation and the
                    ' "Service installed" message can therefore run before installation finishes.
                    ' The path is fixed to the .NET 4 Framework folder under SystemRoot.
                    Shell(Environment.GetEnvironmentVariable("SystemRoot") & "\Microsoft.NET\Framework\v4.0.30319\installutil.exe /LogFile= """ & strPathInstall & "JalnoNixService.exe""", AppWinStyle.Hide)

                    ' Creating the Jobs subkey lets GetJobs and SaveJobsOrder find it before any
                    ' job is added. CreateSubKey simply opens the key if it already exists.
                    My.Computer.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs")
                    MessageBox.Show("Service installed", "Service Control", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Could Not Find File: " & strPathInstall & "JalnoNixService.exe", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Catch exp As Exception
            MessageBox.Show("Check The Application Event Log For Detailed Error Messages." & vbNewLine & exp.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the service on a background worker. The web service check and the empty-configuration
    ''' check only warn, and the start goes ahead either way.
    ''' </summary>
    Private Sub cmdServiceStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdServiceStart.Click
        If Not String.IsNullOrEmpty(sWebURL) Then
            If Not GetWebServiceStatus(sWebURL) Then
                MessageBox.Show("Web service at " & sWebURL & " is unavailable", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        ' Clearing the selection raises SelectedIndexChanged with no rows selected, which disables
        ' the editing controls and job buttons while the service starts.
        ListViewJobFiles.SelectedItems.Clear()
        If ListViewJobFiles.Items.Count = 0 And String.IsNullOrEmpty(sWebURL) Then
            MessageBox.Show("Nothing to do! You must add a job to the list or configure the web service first.", "Service Not Configured")
        End If
        StatusStripService.Text = "Starting services. This may take a minute."
        Dim worker1 As New System.ComponentModel.BackgroundWorker
        ' Assigning the WithEvents field before RunWorkerAsync wires bgwServiceStart_DoWork to
        ' this worker; a new worker is created on each click.
        bgwServiceStart = worker1
        worker1.RunWorkerAsync()
        ' The buttons are disabled at once, and later heartbeats set them from the real service
        ' state.
        cmdServiceStart.Enabled = False
        cmdServiceUninstall.Enabled = False
    End Sub

    ''' <summary>
    ''' Follows the same pattern as Start: the stop and its wait of up to a minute run on
    ''' bgwServiceStop.
    ''' </summary>
    Private Sub cmdServiceStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdServiceStop.Click
        ListViewJobFiles.SelectedItems.Clear()
        StatusStripService.Text = "Stopping services. This may take a minute."
        Dim worker2 As New System.ComponentModel.BackgroundWorker
        bgwServiceStop = worker2
        worker2.RunWorkerAsync()
        cmdServiceStop.Enabled = False
    End Sub

    ''' <summary>
    ''' Removes the selected job. While the service runs, it is stopped first, the job is deleted
    ''' and its row removed, and the service is started again only if rows remain. Otherwise only
    ''' the delete and the row removal happen.
    ''' </summary>
    Private Sub cmdRemoveJobFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRemoveJobFile.Click
        Dim sJobFile As String

        If ListViewJobFiles.SelectedItems.Count = 0 Then
            Exit Sub
        Else
            ButtonsSettingsDisable()
            ' ServiceStop and ServiceStart run on the UI thread here, so the form waits for each
            ' of them, up to a minute.
            If GetServiceStatus() = ServiceStatus.Running Then
                ServiceStop()
                sJobFile = ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim
                JobDelete(sJobFile)
                ' The row index is taken from the selection, which still points at the job deleted
                ' above.
                ListViewJobFiles.Items.RemoveAt(ListViewJobFiles.SelectedItems(0).Index)
                If ListViewJobFiles.Items.Count = 0 Then
                    Exit Sub
                Else
                    ServiceStart()
                End If
            Else
                sJobFile = ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim
                JobDelete(sJobFile)
                ' The selection is tested again before the row is removed, because JobDelete runs
                ' in between.
                If ListViewJobFiles.SelectedItems.Count <> 0 Then
                    ListViewJobFiles.Items.RemoveAt(ListViewJobFiles.SelectedItems(0).Index)
                End If
            End If
        End If
    End Sub

    Private Sub cmdEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEmail.Click
        FormEmail.ShowDialog()
    End Sub

    ''' <summary>
    ''' Writes the edited settings for the selected job and sets its run state to Restart. Answering
    ''' Yes then calls RestartJob, which sets the state to Started.
    ''' </summary>
    Private Sub cmdSaveChanges_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveChanges.Click
        Dim sJobFile As String

        If ListViewJobFiles.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        sJobFile = ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim
        JobSave(sJobFile)
        ' A job left at Restart counts as paused: GetJobStatus shows it as Paused or Stopping, and
        ' the Stop Job button stays disabled.
        SetRunState(sJobFile, RunState.Restart)
        If MessageBox.Show("Restart job?", "Service Control", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            RestartJob()
        End If
    End Sub

    ''' <summary>
    ''' Enables the full set of schedule and option controls. GetJobSettings and EnableSchedule then
    ''' disable the group that does not apply to the chosen mode.
    ''' </summary>
    Private Sub ButtonsSettingsEnable()
        dtpStartDate.Enabled = True
        dtpStartTime.Enabled = True
        ddlDailyUnits.Enabled = True
        ddlFrequency.Enabled = True
        txtDailyValue.Enabled = True
        txtCmdArguments.Enabled = True
        rbInterval.Enabled = True
        rbSchedule.Enabled = True
        cbExtendedLogs.Enabled = True
        txtJobTimeout.Enabled = True
    End Sub

    ''' <summary>
    ''' Disables every control that JobSave reads, so no settings can be edited without a selected
    ''' row.
    ''' </summary>
    Private Sub ButtonsSettingsDisable()
        dtpStartDate.Enabled = False
        dtpStartTime.Enabled = False
        ddlDailyUnits.Enabled = False
        ddlFrequency.Enabled = False
        txtDailyValue.Enabled = False
        txtCmdArguments.Enabled = False
        rbInterval.Enabled = False
        rbSchedule.Enabled = False
        cbExtendedLogs.Enabled = False
        txtJobTimeout.Enabled = False
    End Sub

    ''' <summary>
    ''' Fills the list view from the registry. Each value name under Jobs is a job name, and for
    ''' each one the path, last run and PID are read from the job's own subkey, not from the Jobs
    ''' value data. It returns the value names found, or an empty list when the Jobs key is missing.
    ''' </summary>
    Private Function GetJobs() As ArrayList
        Dim sJobList, sJobData As New ArrayList
        Dim JobKey As RegistryKey
        Dim jobValue As Object
        Dim sJobPID As String
        Dim sJobLastRun As String
        Dim sValue As String
        Dim count As Integer

        ' Opening the key here only tests whether it exists; the second open below is the one that
        ' gets used.
        If My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True) IsNot Nothing Then
            Try
                JobKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True)
                For Each sValue In JobKey.GetValueNames
                    sJobList.Add(sValue)
                    jobValue = JobKey.GetValue(sValue)
                    sJobData.Add(jobValue)
                Next sValue
                If sJobList.Count = 0 Then
                    Return sJobList
                Else
                    For count = 0 To sJobList.Count - 1
                        sJobLastRun = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & sJobList.Item(count).ToString, "JobRun", ""))
                        sJobPID = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & sJobList.Item(count).ToString, "JobPID", ""))
                        ' The row shows the Path value of the job's subkey, which JobAddNew set to
                        ' the same full path as the Jobs value.
                        JobAddToListView("Unknown", GetJobFileName(sJobList.Item(count).ToString), sJobLastRun, sJobPID)
                    Next count
                End If
            Catch exp As Exception
                ' Rows added before the failure stay in the list.
                MessageBox.Show("Error: " & exp.Message.ToString, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return sJobList
            End Try
        End If

        Return sJobList

    End Function

    ''' <summary>
    ''' Returns the Path value from the job's subkey, with an empty string as the default when that
    ''' value is missing. A registry error is reported in a message box and also yields an empty
    ''' string.
    ''' </summary>
    Private Function GetJobFileName(ByVal JobName As String) As String
        Dim JobPath As String
        JobPath = String.Empty

        Try
            JobPath = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "Path", ""))
        Catch exp As Exception
            MessageBox.Show("Error: " & exp.Message.ToString, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return JobPath
        End Try
        Return JobPath
    End Function

    ''' <summary>
    ''' Registers a job in two places: the Jobs value that lists it and a subkey, named by the
    ''' file's base name, that holds its settings. The defaults give an interval schedule of every 5
    ''' minutes, a start date and time of now, application logging off and RetriesBeforeKill set to
    ''' 60.
    ''' </summary>
    Private Function JobAddNew(ByVal JobFilePath As String) As Boolean
        Dim JobName As String = Path.GetFileNameWithoutExtension(JobFilePath)

        Try
            ' Example: C:\Jobs\Nightly.sic becomes the value Nightly under Jobs and the subkey
            ' Nightly holding Path = C:\Jobs\Nightly.sic.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", JobName, JobFilePath)
            My.Computer.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "Path", JobFilePath)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "Frequency", "")
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "FrequencyDaily", "True")
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "FrequencyUnits", "Minutes")
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "FrequencyValue", "5")
            ' DateTime.Now is passed as an object, so the registry stores its text form in the
            ' current culture, which GetJobSettings parses back with DateTime.Parse.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "StartDate", DateTime.Now)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "StartTime", DateTime.Now)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "EnableAppLog", "False")
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "RetriesBeforeKill", "60")
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "RunState", 1)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "CmdArguments", "")
            Return True
        Catch exp As Exception
            MessageBox.Show("Error: " & exp.Message, strOEM & "Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes RunState for the job named by the file's base name. It returns False without writing
    ''' when the job file no longer exists or the write fails, and callers report that as an error.
    ''' </summary>
    Private Function SetRunState(ByVal JobFilePath As String, ByVal JobState As RunState) As Boolean
        Dim JobName As String = Path.GetFileNameWithoutExtension(JobFilePath)

        Try
            If Not File.Exists(JobFilePath) Then
                Return False
            End If
            ' The enum value is stored as an Integer, which the registry keeps as a DWORD that
            ' GetRunState casts back.
            Dim JobStateValue As Integer = Convert.ToInt16(JobState)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "RunState", JobStateValue)
            Return True
        Catch exp As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the job's RunState through GetKey. When the key or value cannot be read, the function
    ''' reaches its end without a Return and yields the zero value of RunState.
    ''' </summary>
    Private Function GetRunState(ByVal JobFilePath As String) As RunState
        Dim JobName As String = Path.GetFileNameWithoutExtension(JobFilePath)
        Dim JobKey As RegistryKey

        Try
            JobKey = GetKey(JobName)
            Return CType(JobKey.GetValue("RunState"), RunState)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Copies the editing controls into the job's subkey as strings, then refreshes the schedule
    ''' text and returns focus to the list. Nothing is checked here; the Validating handlers guard
    ''' the daily value and the timeout.
    ''' </summary>
    Private Function JobSave(ByVal JobFilePath As String) As Boolean
        Dim JobName As String = Path.GetFileNameWithoutExtension(JobFilePath)
        Dim sCommand, sFrequency, sDaily, sUnits, sValue, sStartDate, sStartTime, sTimeout As String

        ' job run control settings
        sFrequency = ddlFrequency.Text
        ' FrequencyDaily stores whether the interval option is on, as "True" or "False", and
        ' GetJobSettings reads it back with CBool.
        sDaily = rbInterval.Checked.ToString
        sUnits = ddlDailyUnits.Text
        sValue = txtDailyValue.Text.Trim
        ' Dates are written with CStr in the current culture, and GetJobSettings parses them with
        ' DateTime.Parse in the same culture.
        sStartDate = CStr(dtpStartDate.Value)
        sStartTime = CStr(dtpStartTime.Value)
        sCommand = txtCmdArguments.Text.Trim
        sTimeout = txtJobTimeout.Text.Trim

        Dim bExtdLogs As Boolean = cbExtendedLogs.Checked

        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "Frequency", sFrequency)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "FrequencyDaily", sDaily)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "FrequencyUnits", sUnits)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "FrequencyValue", sValue)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "StartDate", sStartDate)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "StartTime", sStartTime)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "CmdArguments", sCommand)
            ' The timeout box is saved under RetriesBeforeKill.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "RetriesBeforeKill", sTimeout)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "EnableAppLog", bExtdLogs.ToString)

            UpdateFrequencyDisplay()
            ListViewJobFiles.Focus()
            Return True
        Catch exp As Exception
            MessageBox.Show("Error: " & exp.Message, strOEM & "Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the job's stored settings into the editing controls and returns False on any read or
    ''' parse error, which the caller reports. It then disables the controls of the schedule mode
    ''' not in use.
    ''' </summary>
    Private Function GetJobSettings(ByVal JobName As String) As Boolean
        Try
            Dim JobKey As RegistryKey = GetKey(Path.GetFileNameWithoutExtension(JobName))

            dtpStartDate.Value = DateTime.Parse(CStr(JobKey.GetValue("StartDate")))
            dtpStartTime.Value = DateTime.Parse(CStr(JobKey.GetValue("StartTime")))
            txtDailyValue.Text = CStr(JobKey.GetValue("FrequencyValue"))
            ddlDailyUnits.Text = CStr(JobKey.GetValue("FrequencyUnits"))
            ' Setting rbInterval to False does not check rbSchedule by itself, so schedule mode is
            ' checked explicitly below.
            rbInterval.Checked = CBool(JobKey.GetValue("FrequencyDaily"))
            If rbInterval.Checked = False Then
                rbSchedule.Checked = True
            End If
            ddlFrequency.Text = CStr(JobKey.GetValue("Frequency"))
            txtCmdArguments.Text = CStr(JobKey.GetValue("CmdArguments"))
            txtJobTimeout.Text = CStr(JobKey.GetValue("RetriesBeforeKill"))
            cbExtendedLogs.Checked = CBool(JobKey.GetValue("EnableAppLog"))
            If rbInterval.Checked = True Then
                ddlFrequency.Enabled = False
                dtpStartDate.Enabled = False
                dtpStartTime.Enabled = False
            Else
                txtDailyValue.Enabled = False
                ddlDailyUnits.Enabled = False
            End If
            Return True
        Catch exp As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False when any row already has a file of the same name, ignoring folders. An empty
    ''' list gives True.
    ''' </summary>
    Private Function JobNotInList(ByVal FileName As String) As Boolean
        Dim Count As Integer
        For Count = 0 To ListViewJobFiles.Items.Count - 1
            ' Example: C:\A\Job.sic and D:\B\Job.sic count as the same job.
            If Path.GetFileName(FileName).ToString = Path.GetFileName(ListViewJobFiles.Items(Count).SubItems(1).Text.Trim) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Sets the job buttons from the service state and the selected job's run state, then loads
    ''' that job's settings. Switching rows raises this event once for the deselection, which takes
    ''' the Else branch, and once for the new selection.
    ''' </summary>
    Private Sub ListViewJobFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewJobFiles.SelectedIndexChanged
        If ListViewJobFiles.SelectedItems.Count <> 0 Then
            ' With the service stopped, every setting can be edited, and Stop Job is offered only
            ' when the job is not already Paused or Restart.
            If GetServiceStatus() = ServiceStatus.NotRunning Then
                ButtonsSettingsEnable()
                cmdRemoveJobFile.Enabled = True
                cmdRestartJob.Enabled = True
                cmdSaveChanges.Enabled = True
                If GetRunState(ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim) = RunState.Paused _
                Or GetRunState(ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim) = RunState.Restart _
                Then
                    cmdStopJob.Enabled = False
                Else
                    cmdStopJob.Enabled = True
                End If
            ElseIf GetServiceStatus() = ServiceStatus.Running Then
                If GetRunState(ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim) = RunState.Paused _
                Or GetRunState(ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim) = RunState.Restart _
                Then
                    ButtonsSettingsEnable()
                    cmdStopJob.Enabled = False
                    cmdRestartJob.Enabled = True
                    cmdRestartJob.Enabled = True
                    cmdSaveChanges.Enabled = True
                Else
                    cmdStopJob.Enabled = True
                End If
            End If

            ' GetJobSettings runs after this call, and the date, text and radio controls it
            ' changes raise their own change events, which refresh the schedule text again with
            ' the loaded values.
            UpdateFrequencyDisplay()
            If GetJobSettings(ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim) = False Then
                MessageBox.Show("Error Reading Job File Settings: " & ListViewJobFiles.SelectedItems(0).SubItems(1).Text.Trim, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        Else
            StatusStripSchedule.Text = String.Empty
            ButtonsSettingsDisable()
            cmdStopJob.Enabled = False
            cmdRestartJob.Enabled = False
            cmdSaveChanges.Enabled = False
            cmdRemoveJobFile.Enabled = False
        End If
    End Sub

    Private Sub ddlFrequency_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlFrequency.SelectedIndexChanged
        UpdateFrequencyDisplay()
    End Sub

    Private Sub ddlDailyUnits_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDailyUnits.SelectedIndexChanged
        UpdateFrequencyDisplay()
    End Sub

    ''' <summary>
    ''' Accepts only a plain number. A comma is refused before the IsNumeric test because IsNumeric
    ''' also accepts numbers with group separators such as "1,000". Setting e.Cancel keeps focus in
    ''' the box until the value is fixed.
    ''' </summary>
    Private Sub txtDailyValue_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtDailyValue.Validating
        If txtDailyValue.Text.Contains(",") Then
            MessageBox.Show("Invalid Daily Frequency Value", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
            e.Cancel = True
            Exit Sub
        Else
            If Not IsNumeric(txtDailyValue.Text.Trim) Then
                MessageBox.Show("Invalid Daily Frequency Value", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.Cancel = True
                Exit Sub
            End If
        End If
        UpdateFrequencyDisplay()
    End Sub

    ''' <summary>
    ''' Builds the schedule text in the status strip from the editing controls, and only when a row
    ''' is selected. Example: interval mode with 15 and Hours gives "Run Every 15 Hours", and Weekly
    ''' with a start date on a Tuesday and a time of 08:30 gives "Run Weekly on Tuesday at
    ''' 08:30:00".
    ''' </summary>
    Private Sub UpdateFrequencyDisplay()
        If ListViewJobFiles.Items.Count = 0 Then Exit Sub
        If ListViewJobFiles.SelectedItems.Count = 0 Then Exit Sub

        If rbInterval.Checked Then
            StatusStripSchedule.Text = "Run Every " & txtDailyValue.Text.Trim & " " & ddlDailyUnits.Text
        Else
            Select Case ddlFrequency.Text
                Case "Hourly"
                    StatusStripSchedule.Text = "Run Hourly at " & dtpStartTime.Value.TimeOfDay.ToString
                    ' A start date earlier than now, compared including its time part, reads as
                    ' "starting today." instead of the date.
                    If dtpStartDate.Value < Now Then
                        StatusStripSchedule.Text &= " starting today."
                    Else
                        StatusStripSchedule.Text &= " starting " & dtpStartDate.Value.Date.ToShortDateString
                    End If
                Case "Daily"
                    StatusStripSchedule.Text = "Run Daily at " & dtpStartTime.Value.TimeOfDay.ToString
                    If dtpStartDate.Value < Now Then
                        StatusStripSchedule.Text &= " starting today."
                    Else
                        StatusStripSchedule.Text &= " starting " & dtpStartDate.Value.Date.ToShortDateString
                    End If
                Case "Mon - Fri"
                    StatusStripSchedule.Text = "Run Monday - Friday at " & dtpStartTime.Value.TimeOfDay.ToString
                    If dtpStartDate.Value < Now Then
                        StatusStripSchedule.Text &= " starting today."
                    Else
                        StatusStripSchedule.Text &= " starting " & dtpStartDate.Value.Date.ToShortDateString
                    End If
                Case "Weekly"
                    StatusStripSchedule.Text = "Run Weekly on " & dtpStartDate.Value.DayOfWeek.ToString & " at " & dtpStartTime.Value.TimeOfDay.ToString
                ' Monthly names the day of the month; for example, a start date on the 15th gives
                ' "Run Monthly on 15 at ...".
                Case "Monthly"
                    StatusStripSchedule.Text = "Run Monthly on " & dtpStartDate.Value.Day.ToString & " at " & dtpStartTime.Value.TimeOfDay.ToString
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Each tick redraws the service buttons and every row's status. The interval comes from
    ''' DisplayRefreshRate.
    ''' </summary>
    Private Sub tmrServiceHeartbeat_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrServiceHeartbeat.Tick
        ServiceStatusUpdate()
    End Sub

    ''' <summary>
    ''' Requires a whole number of zero or more. "abc" fails IsNumeric; "2.5" passes IsNumeric but
    ''' fails Integer.TryParse, so the box is reset to "0"; "-5" parses but is below zero. In each
    ''' case e.Cancel keeps focus in the box.
    ''' </summary>
    Private Sub txtJobTimeout_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtJobTimeout.Validating
        Dim errmsg As String = "Timeout must be a whole number representing the number of minutes to wait before terminating a " & strOEM & " process." & vbNewLine & vbNewLine & "Recommended value is 60."
        Dim iIntTest As Integer = 0

        If Not IsNumeric(txtJobTimeout.Text.Trim) Then
            MessageBox.Show(errmsg, strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
            e.Cancel = True
        ElseIf Not Integer.TryParse(txtJobTimeout.Text.Trim, iIntTest) Then
            MessageBox.Show(errmsg, strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtJobTimeout.Text = CStr(iIntTest)
            e.Cancel = True
        Else
            If Convert.ToInt16(txtJobTimeout.Text.Trim) < 0 Then
                MessageBox.Show(errmsg, strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables the interval controls or the schedule controls according to rbInterval and disables
    ''' the other group.
    ''' </summary>
    Private Sub EnableSchedule()
        If rbInterval.Checked Then
            ddlDailyUnits.Enabled = True
            txtDailyValue.Enabled = True
            dtpStartDate.Enabled = False
            dtpStartTime.Enabled = False
            ddlFrequency.Enabled = False
        Else
            dtpStartDate.Enabled = True
            dtpStartTime.Enabled = True
            ddlFrequency.Enabled = True
            ddlDailyUnits.Enabled = False
            txtDailyValue.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' If both options end up checked, this handler only unchecks the other one. That change raises
    ''' rbSchedule's CheckedChanged, which then applies EnableSchedule with a single option checked.
    ''' </summary>
    Private Sub rbInterval_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbInterval.CheckedChanged
        If rbSchedule.Checked And rbInterval.Checked Then
            rbSchedule.Checked = False
            Exit Sub
        Else
            EnableSchedule()
            UpdateFrequencyDisplay()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the interval handler: unchecking rbInterval re-enters that handler, which applies
    ''' EnableSchedule once only one option is checked.
    ''' </summary>
    Private Sub rbSchedule_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSchedule.CheckedChanged
        If rbInterval.Checked And rbSchedule.Checked Then
            rbInterval.Checked = False
            Exit Sub
        Else
            EnableSchedule()
            UpdateFrequencyDisplay()
        End If
    End Sub

    Private Sub dtpStartDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpStartDate.ValueChanged
        UpdateFrequencyDisplay()
    End Sub

    Private Sub dtpStartTime_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpStartTime.ValueChanged
        UpdateFrequencyDisplay()
    End Sub
    Private Function GetServiceStatus() As ServiceStatus
        ' The service counts as installed only when ImagePath exists under its key. Running is
        ' decided by process name, so any process named JalnoNixService counts as the service.
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "ImagePath", Nothing) Is Nothing Then
            Return ServiceStatus.NotInstalled
        End If
        If Process.GetProcessesByName("JalnoNixService").Length > 0 Then
            Return ServiceStatus.Running
        Else
            Return ServiceStatus.NotRunning
        End If
    End Function

    ''' <summary>
    ''' Builds "Status|Step|Batch|LastRun|PID" for one job from its subkey, where the first field is
    ''' a JobStatus name. A job with neither a last run nor a PID counts as Scheduled, or as Paused
    ''' when its run state is Paused or Restart.
    ''' </summary>
    Private Function GetJobStatus(ByVal JobPath As String) As String
        Dim Status As String = String.Empty
        Dim RunState As RunState
        Dim sPID As String = String.Empty
        Dim sLastRun As String = String.Empty
        Dim Batch As String = String.Empty
        Dim LastStep As String = String.Empty

        Try
            Dim JobName As String = Path.GetFileNameWithoutExtension(JobPath)
            sLastRun = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobRun", ""))
            sPID = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobPID", ""))
            RunState = GetRunState(JobPath)
            If sLastRun = "" _
            AndAlso sPID = "" _
            Then
                If (RunState = ModuleMain.RunState.Paused Or RunState = ModuleMain.RunState.Restart) Then
                    Status = JobStatus.Paused.ToString
                Else
                    Status = JobStatus.Scheduled.ToString
                End If
            Else
                Dim IsJobRunning As Boolean = False
                ' A stored PID is checked against live processes. GetProcessById throws when no
                ' such process exists or the text is not a number; the job's PID is then cleared
                ' and JobRunCompleted is stamped with the current time.
                If Not String.IsNullOrEmpty(sPID) Then
                    Try
                        Dim FindPID As Process = Process.GetProcessById(CInt(sPID))
                        IsJobRunning = True
                    Catch exp As Exception
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobPID", "", RegistryValueKind.String)
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobRunCompleted", DateTime.Now.ToString(), RegistryValueKind.String)
                        IsJobRunning = False
                    End Try
                End If
                ' Example: a date in JobRun with a live PID and a run state of Paused gives
                ' Stopping. The same job with no live process gives Paused, or Pending when it is
                ' not paused. A purely numeric JobRun gives Running.
                If IsDate(sLastRun) Then
                    If IsJobRunning Then
                        If (RunState = ModuleMain.RunState.Paused Or RunState = ModuleMain.RunState.Restart) Then
                            Status = JobStatus.Stopping.ToString
                        Else
                            Status = JobStatus.Running.ToString
                        End If
                    Else
                        If (RunState = ModuleMain.RunState.Paused Or RunState = ModuleMain.RunState.Restart) Then
                            Status = JobStatus.Paused.ToString
                        Else
                            Status = JobStatus.Pending.ToString
                        End If
                    End If
                ElseIf IsNumeric(sLastRun) Then
                    Status = JobStatus.Running.ToString
                Else
                    Status = JobStatus.Unknown.ToString
                End If
            End If
            Batch = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "LastBatch", String.Empty))
            LastStep = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "ResumeStep", String.Empty))
            ' ResumeStep numbers are shown as step names; for example, "3" shows as Import. Steps
            ' 5 and 6 both show as Export, and any other number stays as digits.
            If IsNumeric(LastStep) Then
                Select Case CInt(LastStep)
                    Case 1
                        LastStep = "Startup"
                    Case 2
                        LastStep = "PreProcess"
                    Case 3
                        LastStep = "Import"
                    Case 4
                        LastStep = "Processing"
                    Case 5
                        LastStep = "Export"
                    Case 6
                        LastStep = "Export"
                    Case 7
                        LastStep = "Imprint"
                    Case 8
                        LastStep = "PostProcess"
                    Case 0
                        LastStep = "Complete"
                End Select
            End If
        Catch exp As Exception
            ' Any other failure keeps the fields read before it and sets the status to Unknown.
            Status = JobStatus.Unknown.ToString
        End Try
        ' All five fields are joined, empty ones included, so ServiceStatusUpdate can split them
        ' by position.
        Return Status & "|" & LastStep & "|" & Batch & "|" & sLastRun & "|" & sPID
    End Function

    ''' <summary>
    ''' Sets the service buttons for one of three states, then refreshes the status columns of every
    ''' row. A row whose file is missing is marked Missing in red and keeps its other columns.
    ''' </summary>
    Private Sub ServiceStatusUpdate()
        Select Case GetServiceStatus()
            Case ServiceStatus.NotRunning
                cmdServiceStart.Enabled = True
                cmdServiceStop.Enabled = False
                cmdServiceUninstall.Enabled = True
                cmdServiceInstall.Enabled = False
                ' The account list is enabled only when the service is not installed, because the
                ' account is fixed at install.
                ddlServiceAccount.Enabled = False
                cmdEmail.Enabled = True
                cmdAddJobFile.Enabled = True
                ServiceStopRequested = False
                StatusStripService.Text = "Service Status: Not Running"
            Case ServiceStatus.Running
                cmdServiceStart.Enabled = False
                cmdServiceStop.Enabled = True
                cmdServiceUninstall.Enabled = False
                cmdServiceInstall.Enabled = False
                ddlServiceAccount.Enabled = False
                cmdEmail.Enabled = True
                ' Jobs cannot be added or removed while the service runs.
                cmdRemoveJobFile.Enabled = False
                cmdAddJobFile.Enabled = False
                If ServiceStopRequested Then
                    StatusStripService.Text = "Service Stop Requested: Finishing Batches"
                Else
                    StatusStripService.Text = "Service Status: Running"
                End If
            Case ServiceStatus.NotInstalled
                cmdServiceInstall.Enabled = True
                cmdServiceUninstall.Enabled = False
                cmdServiceStart.Enabled = False
                cmdServiceStop.Enabled = False
                ddlServiceAccount.Enabled = True
                cmdAddJobFile.Enabled = False
                StatusStripService.Text = "Please select a service account and click Install Service."
                cmdEmail.Enabled = False
        End Select

        Dim curStatus As String()
        Dim curItem As ListViewItem

        For Each curItem In ListViewJobFiles.Items
            If Not My.Computer.FileSystem.FileExists(curItem.SubItems(1).Text.Trim) Then
                curItem.SubItems(0).Text = JobStatus.Missing.ToString
                curItem.ForeColor = Color.Red
            Else
                ' Fields go to columns by position: the status to column 0, then the step, batch,
                ' last run and PID to columns 2 through 5. Column 1, the path, is left untouched.
                curStatus = (GetJobStatus(curItem.SubItems(1).Text.Trim)).Split("|"c)
                If curStatus.GetUpperBound(0) >= 2 Then
                    curItem.SubItems(0).Text = curStatus(0)
                    curItem.SubItems(2).Text = curStatus(1)
                    curItem.SubItems(3).Text = curStatus(2)
                    curItem.SubItems(4).Text = curStatus(3)
                    curItem.SubItems(5).Text = curStatus(4)
                End If
                curItem.ForeColor = Color.Black
            End If
        Next
    End Sub

    Public Sub JobCheck()
        Dim JobKey As RegistryKey
        Dim Value As String
        Dim jobValue As Object
        Dim sJobData As New ArrayList
        Dim I As Integer

        If My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True) IsNot Nothing Then
            Try
                JobKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True)
                For Each Value In JobKey.GetValueNames
                    jobValue = JobKey.GetValue(Value)
                    sJobData.Add(jobValue)
                Next Value
                If sJobData.Count = 0 Then
                    ListViewJobFiles.Items.Clear()
                Else
                    For I = 0 To sJobData.Count - 1
                        If Not My.Computer.FileSystem.FileExists(sJobData.Item(I).ToString) Then
                            ListViewJobFiles.Items(I).ForeColor = Color.Red
                        Else
                            ListViewJobFiles.Items(I).ForeColor = Color.Black
                        End If
                    Next I
                    Exit Sub
                End If
            Catch exp As Exception
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Public entry point that runs the same check as JobCheck.
    ''' </summary>
    Public Sub JobCheckTimer()
        JobCheck()
    End Sub

    ''' <summary>
    ''' Marks the selected job Paused in its subkey and opens its settings for editing. The
    ''' heartbeat then shows it as Stopping while its process is alive and as Paused afterwards.
    ''' </summary>
    Private Sub cmdStopJob_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdStopJob.Click
        If ListViewJobFiles.SelectedItems.Count > 0 Then
            If Not SetRunState(ListViewJobFiles.SelectedItems(0).SubItems(1).Text, RunState.Paused) Then
                MessageBox.Show("Error stopping job!", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Else
                cmdStopJob.Enabled = False
                ButtonsSettingsEnable()
                cmdRestartJob.Enabled = True
                cmdSaveChanges.Enabled = True
            End If
        Else
            MessageBox.Show("Please select job from the list!", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub cmdRestartJob_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRestartJob.Click
        RestartJob()
    End Sub

    ''' <summary>
    ''' Marks the selected job Started. Clearing the selection then raises SelectedIndexChanged,
    ''' which disables the editing controls and job buttons.
    ''' </summary>
    Private Sub RestartJob()
        If ListViewJobFiles.SelectedItems.Count <> 0 Then
            If Not SetRunState(ListViewJobFiles.SelectedItems(0).SubItems(1).Text, RunState.Started) Then
                MessageBox.Show("Error starting job!", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Else
                cmdRestartJob.Enabled = False
                ListViewJobFiles.SelectedItems.Clear()
            End If
        Else
            MessageBox.Show("Please select job from the list!", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub txtDailyValue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDailyValue.TextChanged
        UpdateFrequencyDisplay()
    End Sub

    ''' <summary>
    ''' Opens the Windows Services console through the shell so the service can be managed there.
    ''' </summary>
    Private Sub cmdSystemServices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSystemServices.Click
        Try
            Process.Start("services.msc")
        Catch ex As Exception
            MessageBox.Show("Failed to open ""Windows"" Services Manager.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Disables the service and job buttons for an uninstall; ServiceStatusUpdate enables the right
    ''' ones again on the next tick.
    ''' </summary>
    Private Sub ButtonsDisableUninstall()
        cmdServiceUninstall.Enabled = False
        cmdServiceStart.Enabled = False
        cmdServiceStop.Enabled = False
        cmdAddJobFile.Enabled = False
        cmdRemoveJobFile.Enabled = False
        cmdRestartJob.Enabled = False
        cmdEmail.Enabled = False
        cmdSaveChanges.Enabled = False
        cmdStopJob.Enabled = False
    End Sub

    ''' <summary>
    ''' Starts a move drag carrying the list's SelectedItems collection. DragEnter and DragOver
    ''' accept only data of that type.
    ''' </summary>
    Private Sub ListViewJobFiles_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles ListViewJobFiles.ItemDrag
        Try
            ListViewJobFiles.DoDragDrop(ListViewJobFiles.SelectedItems, DragDropEffects.Move)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ListViewJobFiles_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListViewJobFiles.DragEnter
        Try
            If e.Data.GetDataPresent(GetType(ListView.SelectedListViewItemCollection)) = True Then
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ListViewJobFiles_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListViewJobFiles.DragOver
        Try
            If e.Data.GetDataPresent(GetType(ListView.SelectedListViewItemCollection)) = True Then
                Dim objListView As ListView = TryCast(sender, ListView)

                If objListView Is Nothing Then Return

                ' e.X and e.Y are screen coordinates, so they are converted to the list's client
                ' area before the nearest row is found.
                Dim objPoint As Point = objListView.PointToClient(New Point(e.X, e.Y))
                Dim intIndex As Integer = objListView.InsertionMark.NearestIndex(objPoint)

                If intIndex > -1 Then
                    Dim objBounds As Rectangle = objListView.GetItemRect(intIndex)

                    ' Example: for a row 200 pixels wide at Left 0, a cursor at X = 150 is past
                    ' the midpoint of 100, so the mark appears after that row.
                    If objPoint.X > objBounds.Left + (objBounds.Width / 2) Then
                        objListView.InsertionMark.AppearsAfterItem = True
                    Else
                        objListView.InsertionMark.AppearsAfterItem = False
                    End If

                    objListView.InsertionMark.Index = intIndex
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Moves the first selected row to the insertion mark and flags the new order to be saved on
    ''' close.
    ''' </summary>
    Private Sub ListViewJobFiles_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListViewJobFiles.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(ListView.SelectedListViewItemCollection)) Then
                Dim objListView As ListView = TryCast(sender, ListView)

                If objListView Is Nothing Then Return
                If objListView.SelectedItems.Count = 0 Then Exit Sub

                Dim objItem As ListViewItem = objListView.SelectedItems(0)

                If objItem Is Nothing Then Exit Sub

                Dim insertIndex As Integer = objListView.InsertionMark.Index

                If insertIndex = -1 Then Exit Sub

                ' Example: a mark shown after row 2 inserts at index 3.
                If objListView.InsertionMark.AppearsAfterItem Then
                    insertIndex += 1
                End If

                ' A clone is inserted because the original row still belongs to the list. The
                ' original is then removed by reference, so the index shift caused by the insert
                ' does not matter.
                objListView.Items.Insert(insertIndex, CType(objItem.Clone(), ListViewItem))
                objListView.Items(insertIndex).Selected = True
                objListView.Items.Remove(objItem)
                IsJobListSorted = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Edits the web service address and polling interval in a dialog. OK stores the new values in
    ''' the fields and writes them to the service key, while Cancel changes nothing; if the write
    ''' fails, the fields keep the new values.
    ''' </summary>
    Private Sub cmdWebService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWebService.Click
        Dim dlgWebURL As New WebServiceUrl
        dlgWebURL.URL = sWebURL
        dlgWebURL.PollingInterval = iPollingInterval
        If dlgWebURL.ShowDialog = Windows.Forms.DialogResult.OK Then
            sWebURL = CStr(dlgWebURL.URL)
            iPollingInterval = CInt(dlgWebURL.PollingInterval)
            Try
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WebService", sWebURL, RegistryValueKind.String)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "PollingInterval", iPollingInterval, RegistryValueKind.DWord)
            Catch exp As Exception
                MessageBox.Show("Error setting web service values", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so the wait of up to a minute in ServiceStart does not hold up the
    ''' form.
    ''' </summary>
    Private Sub bgwServiceStart_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwServiceStart.DoWork
        ServiceStart()
    End Sub

    Private Sub bgwServiceStop_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwServiceStop.DoWork
        ServiceStop()
    End Sub

    ''' <summary>
    ''' Asks the service control manager to start JalnoNixService and waits up to one minute for
    ''' Running. A failure to start, or a timeout, which WaitForStatus reports by throwing, ends in
    ''' an error message.
    ''' </summary>
    Private Sub ServiceStart()
        Try
            Dim sc As New System.ServiceProcess.ServiceController("JalnoNixService")
            sc.Start()
            sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromMinutes(1))
        Catch exp As Exception
            MessageBox.Show("Failed to Start Service." & vbNewLine & exp.Message, strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Waits up to a minute for the service to stop, so that callers can change the jobs and start it
    ''' again.
    ''' </summary>
    Private Sub ServiceStop()
        ' The flag is set before the stop so that a heartbeat during the wait shows "Finishing
        ' Batches".
        ServiceStopRequested = True
        Try
            Dim sc As New System.ServiceProcess.ServiceController("JalnoNixService")
            sc.Stop()
            sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(1))
        Catch exp As Exception
            MessageBox.Show("Failed to Stop Service." & vbNewLine & exp.Message, strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Stops a running service first, then runs the removal. The wait in ServiceStop finishes
    ''' before installutil is launched.
    ''' </summary>
    Private Sub ServiceUninstall()
        If GetServiceStatus() = ServiceStatus.Running Then
            ServiceStop()
        End If
        ServiceRemove()
    End Sub

    ''' <summary>
    ''' Selects the account the service was installed with, or none.
    ''' </summary>
    Private Sub ServiceAccountCheck()
        ' FindStringExact returns -1 when no item matches or the value is empty, which leaves
        ' nothing selected.
        ddlServiceAccount.SelectedIndex = ddlServiceAccount.FindStringExact(Convert.ToString(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "ServiceAccount", String.Empty)))
    End Sub

    ''' <summary>
    ''' No part of the suite reads the content of a job file, so every job file that is there is taken.
    ''' </summary>
    Private Function CheckPreIndexBatch(ByVal JobFilePath As String) As Boolean
        Return File.Exists(JobFilePath)
    End Function

    ''' <summary>
    ''' Adds a row with the columns Status, Path, Step, Last Batch, Last Run and PID.
    ''' </summary>
    Private Sub JobAddToListView(ByVal Status As String, ByVal JobFilePath As String, ByVal LastRun As String, ByVal PID As String)
        ListViewJobFiles.Items.Add(New ListViewItem(New String() {Status, JobFilePath, String.Empty, String.Empty, LastRun, PID}))
    End Sub

    ''' <summary>
    ''' Runs installutil /u on JalnoNixService.exe in a visible window. Because Shell returns
    ''' without waiting for the program to end, it pauses two seconds before reporting success.
    ''' </summary>
    Private Sub ServiceRemove()
        Try
            If File.Exists(strPathInstall & "JalnoNixService.exe") Then
                Shell(Environment.GetEnvironmentVariable("SystemRoot") & "\Microsoft.NET\Framework\v4.0.30319\installutil.exe /u /LogFile= """ & strPathInstall & "JalnoNixService.exe""", AppWinStyle.NormalFocus)
                Thread.Sleep(2000)
            Else
                MessageBox.Show("Could Not Find File: " & strPathInstall & "JalnoNixService.exe", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            MessageBox.Show("Service uninstalled", "Service Control", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch exp As Exception
            MessageBox.Show("Failed to Remove Service." & vbNewLine & exp.Message, strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
