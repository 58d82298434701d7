<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.gbConfigFile = New System.Windows.Forms.GroupBox
        Me.cmdRestartJob = New System.Windows.Forms.Button
        Me.cmdStopJob = New System.Windows.Forms.Button
        Me.ListViewJobFiles = New System.Windows.Forms.ListView
        Me.ColumnJobStatus = New System.Windows.Forms.ColumnHeader
        Me.ColumnJobFilePath = New System.Windows.Forms.ColumnHeader
        Me.ColumnJobStep = New System.Windows.Forms.ColumnHeader
        Me.ColumnJobBatch = New System.Windows.Forms.ColumnHeader
        Me.ColumnJobLastRun = New System.Windows.Forms.ColumnHeader
        Me.ColumnJobPID = New System.Windows.Forms.ColumnHeader
        Me.cmdRemoveJobFile = New System.Windows.Forms.Button
        Me.cmdAddJobFile = New System.Windows.Forms.Button
        Me.gbServiceAccount = New System.Windows.Forms.GroupBox
        Me.cmdWebService = New System.Windows.Forms.Button
        Me.cmdSystemServices = New System.Windows.Forms.Button
        Me.cmdServiceInstall = New System.Windows.Forms.Button
        Me.cmdServiceUninstall = New System.Windows.Forms.Button
        Me.ddlServiceAccount = New System.Windows.Forms.ComboBox
        Me.gbScheduleInterval = New System.Windows.Forms.GroupBox
        Me.rbInterval = New System.Windows.Forms.RadioButton
        Me.lblDailyFrequency = New System.Windows.Forms.Label
        Me.ddlDailyUnits = New System.Windows.Forms.ComboBox
        Me.txtDailyValue = New System.Windows.Forms.TextBox
        Me.gbServiceControl = New System.Windows.Forms.GroupBox
        Me.cmdServiceStop = New System.Windows.Forms.Button
        Me.cmdServiceStart = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbScheduleTime = New System.Windows.Forms.GroupBox
        Me.rbSchedule = New System.Windows.Forms.RadioButton
        Me.lblStartTime = New System.Windows.Forms.Label
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker
        Me.lblFrequency = New System.Windows.Forms.Label
        Me.lblStartDate = New System.Windows.Forms.Label
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker
        Me.ddlFrequency = New System.Windows.Forms.ComboBox
        Me.gbCommandLine = New System.Windows.Forms.GroupBox
        Me.txtCmdArguments = New System.Windows.Forms.TextBox
        Me.gbAdmin = New System.Windows.Forms.GroupBox
        Me.cbExtendedLogs = New System.Windows.Forms.CheckBox
        Me.cmdEmail = New System.Windows.Forms.Button
        Me.cmdSaveChanges = New System.Windows.Forms.Button
        Me.txtJobTimeout = New System.Windows.Forms.TextBox
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.StatusStripService = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusStripSchedule = New System.Windows.Forms.ToolStripStatusLabel
        Me.tmrServiceHeartbeat = New System.Windows.Forms.Timer(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblJobTimeout = New System.Windows.Forms.Label
        Me.gbConfigFile.SuspendLayout()
        Me.gbServiceAccount.SuspendLayout()
        Me.gbScheduleInterval.SuspendLayout()
        Me.gbServiceControl.SuspendLayout()
        Me.gbScheduleTime.SuspendLayout()
        Me.gbCommandLine.SuspendLayout()
        Me.gbAdmin.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbConfigFile
        '
        Me.gbConfigFile.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbConfigFile.Controls.Add(Me.cmdRestartJob)
        Me.gbConfigFile.Controls.Add(Me.cmdStopJob)
        Me.gbConfigFile.Controls.Add(Me.ListViewJobFiles)
        Me.gbConfigFile.Controls.Add(Me.cmdRemoveJobFile)
        Me.gbConfigFile.Controls.Add(Me.cmdAddJobFile)
        Me.gbConfigFile.Location = New System.Drawing.Point(7, 73)
        Me.gbConfigFile.Name = "gbConfigFile"
        Me.gbConfigFile.Size = New System.Drawing.Size(480, 328)
        Me.gbConfigFile.TabIndex = 6
        Me.gbConfigFile.TabStop = False
        Me.gbConfigFile.Text = "Job Configuration Files"
        Me.ToolTip1.SetToolTip(Me.gbConfigFile, "Step 2 - Add job configuration files and configure settings")
        '
        'cmdRestartJob
        '
        Me.cmdRestartJob.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRestartJob.Image = CType(resources.GetObject("cmdRestartJob.Image"), System.Drawing.Image)
        Me.cmdRestartJob.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRestartJob.Location = New System.Drawing.Point(365, 288)
        Me.cmdRestartJob.Name = "cmdRestartJob"
        Me.cmdRestartJob.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.cmdRestartJob.Size = New System.Drawing.Size(95, 30)
        Me.cmdRestartJob.TabIndex = 10
        Me.cmdRestartJob.Text = "R&estart"
        Me.cmdRestartJob.UseVisualStyleBackColor = True
        '
        'cmdStopJob
        '
        Me.cmdStopJob.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdStopJob.Image = CType(resources.GetObject("cmdStopJob.Image"), System.Drawing.Image)
        Me.cmdStopJob.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdStopJob.Location = New System.Drawing.Point(264, 288)
        Me.cmdStopJob.Name = "cmdStopJob"
        Me.cmdStopJob.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.cmdStopJob.Size = New System.Drawing.Size(95, 30)
        Me.cmdStopJob.TabIndex = 9
        Me.cmdStopJob.Text = "&Pause"
        Me.ToolTip1.SetToolTip(Me.cmdStopJob, "Select a job you wold like to stop from server processing. Job status will be up" & _
                "dated shortly.")
        Me.cmdStopJob.UseVisualStyleBackColor = True
        '
        'ListViewJobFiles
        '
        Me.ListViewJobFiles.AllowDrop = True
        Me.ListViewJobFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewJobFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnJobStatus, Me.ColumnJobFilePath, Me.ColumnJobStep, Me.ColumnJobBatch, Me.ColumnJobLastRun, Me.ColumnJobPID})
        Me.ListViewJobFiles.FullRowSelect = True
        Me.ListViewJobFiles.GridLines = True
        Me.ListViewJobFiles.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListViewJobFiles.HideSelection = False
        Me.ListViewJobFiles.Location = New System.Drawing.Point(12, 20)
        Me.ListViewJobFiles.MultiSelect = False
        Me.ListViewJobFiles.Name = "ListViewJobFiles"
        Me.ListViewJobFiles.Size = New System.Drawing.Size(456, 262)
        Me.ListViewJobFiles.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.ListViewJobFiles, "Select a job from the list to configure settings and schedule")
        Me.ListViewJobFiles.UseCompatibleStateImageBehavior = False
        Me.ListViewJobFiles.View = System.Windows.Forms.View.Details
        '
        'ColumnJobStatus
        '
        Me.ColumnJobStatus.Text = "Status"
        '
        'ColumnJobFilePath
        '
        Me.ColumnJobFilePath.Text = "Path"
        Me.ColumnJobFilePath.Width = 235
        '
        'ColumnJobStep
        '
        Me.ColumnJobStep.Text = "Step"
        '
        'ColumnJobBatch
        '
        Me.ColumnJobBatch.Text = "Last Batch"
        Me.ColumnJobBatch.Width = 150
        '
        'ColumnJobLastRun
        '
        Me.ColumnJobLastRun.Text = "Last Run"
        Me.ColumnJobLastRun.Width = 90
        '
        'ColumnJobPID
        '
        Me.ColumnJobPID.Text = "PID"
        Me.ColumnJobPID.Width = 50
        '
        'cmdRemoveJobFile
        '
        Me.cmdRemoveJobFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveJobFile.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.delete
        Me.cmdRemoveJobFile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRemoveJobFile.Location = New System.Drawing.Point(113, 288)
        Me.cmdRemoveJobFile.Name = "cmdRemoveJobFile"
        Me.cmdRemoveJobFile.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.cmdRemoveJobFile.Size = New System.Drawing.Size(95, 30)
        Me.cmdRemoveJobFile.TabIndex = 8
        Me.cmdRemoveJobFile.Text = "&Remove"
        Me.ToolTip1.SetToolTip(Me.cmdRemoveJobFile, "Remove the job from the list. All settings will be discarded.")
        Me.cmdRemoveJobFile.UseVisualStyleBackColor = True
        '
        'cmdAddJobFile
        '
        Me.cmdAddJobFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddJobFile.Image = CType(resources.GetObject("cmdAddJobFile.Image"), System.Drawing.Image)
        Me.cmdAddJobFile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAddJobFile.Location = New System.Drawing.Point(12, 288)
        Me.cmdAddJobFile.Name = "cmdAddJobFile"
        Me.cmdAddJobFile.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.cmdAddJobFile.Size = New System.Drawing.Size(95, 30)
        Me.cmdAddJobFile.TabIndex = 7
        Me.cmdAddJobFile.Tag = ""
        Me.cmdAddJobFile.Text = "&Add Job"
        Me.ToolTip1.SetToolTip(Me.cmdAddJobFile, "Add a job configuration to the list to create a new server process.")
        Me.cmdAddJobFile.UseVisualStyleBackColor = True
        '
        'gbServiceAccount
        '
        Me.gbServiceAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbServiceAccount.Controls.Add(Me.cmdWebService)
        Me.gbServiceAccount.Controls.Add(Me.cmdSystemServices)
        Me.gbServiceAccount.Controls.Add(Me.cmdServiceInstall)
        Me.gbServiceAccount.Controls.Add(Me.cmdServiceUninstall)
        Me.gbServiceAccount.Controls.Add(Me.ddlServiceAccount)
        Me.gbServiceAccount.Location = New System.Drawing.Point(114, 5)
        Me.gbServiceAccount.Name = "gbServiceAccount"
        Me.gbServiceAccount.Size = New System.Drawing.Size(373, 65)
        Me.gbServiceAccount.TabIndex = 3
        Me.gbServiceAccount.TabStop = False
        Me.gbServiceAccount.Text = "Configure Service Account && Install"
        Me.ToolTip1.SetToolTip(Me.gbServiceAccount, "Step 1 - Configure service account and install service")
        '
        'cmdWebService
        '
        Me.cmdWebService.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.drive_web
        Me.cmdWebService.Location = New System.Drawing.Point(309, 22)
        Me.cmdWebService.Name = "cmdWebService"
        Me.cmdWebService.Size = New System.Drawing.Size(30, 30)
        Me.cmdWebService.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.cmdWebService, "Add Web Service")
        Me.cmdWebService.UseVisualStyleBackColor = True
        '
        'cmdSystemServices
        '
        Me.cmdSystemServices.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.cog
        Me.cmdSystemServices.Location = New System.Drawing.Point(273, 22)
        Me.cmdSystemServices.Name = "cmdSystemServices"
        Me.cmdSystemServices.Size = New System.Drawing.Size(30, 30)
        Me.cmdSystemServices.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.cmdSystemServices, "Opens ""Windows"" Services Manager")
        Me.cmdSystemServices.UseVisualStyleBackColor = True
        '
        'cmdServiceInstall
        '
        Me.cmdServiceInstall.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.drive_add
        Me.cmdServiceInstall.Location = New System.Drawing.Point(201, 22)
        Me.cmdServiceInstall.Name = "cmdServiceInstall"
        Me.cmdServiceInstall.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceInstall.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.cmdServiceInstall, "Install Service after you have configured service user account")
        Me.cmdServiceInstall.UseVisualStyleBackColor = True
        '
        'cmdServiceUninstall
        '
        Me.cmdServiceUninstall.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.drive_delete
        Me.cmdServiceUninstall.Location = New System.Drawing.Point(237, 22)
        Me.cmdServiceUninstall.Name = "cmdServiceUninstall"
        Me.cmdServiceUninstall.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceUninstall.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.cmdServiceUninstall, "Remove Service completely from this computer. Required to change Service Account")
        Me.cmdServiceUninstall.UseVisualStyleBackColor = True
        '
        'ddlServiceAccount
        '
        Me.ddlServiceAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.ddlServiceAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlServiceAccount.FormattingEnabled = True
        Me.ddlServiceAccount.ItemHeight = 18
        Me.ddlServiceAccount.Items.AddRange(New Object() {"System", "User"})
        Me.ddlServiceAccount.Location = New System.Drawing.Point(16, 25)
        Me.ddlServiceAccount.Name = "ddlServiceAccount"
        Me.ddlServiceAccount.Size = New System.Drawing.Size(179, 24)
        Me.ddlServiceAccount.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.ddlServiceAccount, "Selected account must have permission to read Input folder and write Output, Log " & _
                "and Backup folders. System accounts cannot access network shares. Network paths " & _
                "must use UNC format.")
        '
        'gbScheduleInterval
        '
        Me.gbScheduleInterval.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbScheduleInterval.Controls.Add(Me.rbInterval)
        Me.gbScheduleInterval.Controls.Add(Me.lblDailyFrequency)
        Me.gbScheduleInterval.Controls.Add(Me.ddlDailyUnits)
        Me.gbScheduleInterval.Controls.Add(Me.txtDailyValue)
        Me.gbScheduleInterval.Location = New System.Drawing.Point(493, 73)
        Me.gbScheduleInterval.Name = "gbScheduleInterval"
        Me.gbScheduleInterval.Size = New System.Drawing.Size(291, 70)
        Me.gbScheduleInterval.TabIndex = 10
        Me.gbScheduleInterval.TabStop = False
        Me.gbScheduleInterval.Text = "Run on a Timed Interval"
        Me.ToolTip1.SetToolTip(Me.gbScheduleInterval, "3 - Configure job schedule")
        '
        'rbInterval
        '
        Me.rbInterval.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbInterval.AutoSize = True
        Me.rbInterval.Location = New System.Drawing.Point(14, 40)
        Me.rbInterval.Name = "rbInterval"
        Me.rbInterval.Size = New System.Drawing.Size(14, 13)
        Me.rbInterval.TabIndex = 10
        Me.rbInterval.TabStop = True
        Me.rbInterval.UseVisualStyleBackColor = True
        '
        'lblDailyFrequency
        '
        Me.lblDailyFrequency.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDailyFrequency.AutoSize = True
        Me.lblDailyFrequency.Location = New System.Drawing.Point(35, 22)
        Me.lblDailyFrequency.Name = "lblDailyFrequency"
        Me.lblDailyFrequency.Size = New System.Drawing.Size(135, 13)
        Me.lblDailyFrequency.TabIndex = 13
        Me.lblDailyFrequency.Text = "Check for New Files Every:"
        '
        'ddlDailyUnits
        '
        Me.ddlDailyUnits.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ddlDailyUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlDailyUnits.FormattingEnabled = True
        Me.ddlDailyUnits.Items.AddRange(New Object() {"Minutes", "Hours"})
        Me.ddlDailyUnits.Location = New System.Drawing.Point(100, 37)
        Me.ddlDailyUnits.Name = "ddlDailyUnits"
        Me.ddlDailyUnits.Size = New System.Drawing.Size(86, 21)
        Me.ddlDailyUnits.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.ddlDailyUnits, "Select Minutes or Hours for timer interval")
        '
        'txtDailyValue
        '
        Me.txtDailyValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDailyValue.Location = New System.Drawing.Point(38, 37)
        Me.txtDailyValue.Name = "txtDailyValue"
        Me.txtDailyValue.Size = New System.Drawing.Size(58, 20)
        Me.txtDailyValue.TabIndex = 11
        Me.txtDailyValue.Text = "5"
        Me.ToolTip1.SetToolTip(Me.txtDailyValue, "Run interval (minutes or hours) for constantly running jobs")
        '
        'gbServiceControl
        '
        Me.gbServiceControl.Controls.Add(Me.cmdServiceStop)
        Me.gbServiceControl.Controls.Add(Me.cmdServiceStart)
        Me.gbServiceControl.Location = New System.Drawing.Point(7, 5)
        Me.gbServiceControl.Name = "gbServiceControl"
        Me.gbServiceControl.Size = New System.Drawing.Size(101, 65)
        Me.gbServiceControl.TabIndex = 1
        Me.gbServiceControl.TabStop = False
        Me.gbServiceControl.Text = "Start/Stop"
        Me.ToolTip1.SetToolTip(Me.gbServiceControl, "7 - When all settings are configured, start the processing server")
        '
        'cmdServiceStop
        '
        Me.cmdServiceStop.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.control_stop_blue
        Me.cmdServiceStop.Location = New System.Drawing.Point(52, 22)
        Me.cmdServiceStop.Name = "cmdServiceStop"
        Me.cmdServiceStop.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceStop.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.cmdServiceStop, "Stop the service")
        Me.cmdServiceStop.UseVisualStyleBackColor = True
        '
        'cmdServiceStart
        '
        Me.cmdServiceStart.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.control_play_blue
        Me.cmdServiceStart.Location = New System.Drawing.Point(16, 22)
        Me.cmdServiceStart.Name = "cmdServiceStart"
        Me.cmdServiceStart.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceStart.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.cmdServiceStart, "Start the service and enable processing for all jobs")
        Me.cmdServiceStart.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 5000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.ReshowDelay = 500
        Me.ToolTip1.Tag = ""
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.ToolTipTitle = "Information:"
        Me.ToolTip1.UseAnimation = False
        Me.ToolTip1.UseFading = False
        '
        'gbScheduleTime
        '
        Me.gbScheduleTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbScheduleTime.Controls.Add(Me.rbSchedule)
        Me.gbScheduleTime.Controls.Add(Me.lblStartTime)
        Me.gbScheduleTime.Controls.Add(Me.dtpStartTime)
        Me.gbScheduleTime.Controls.Add(Me.lblFrequency)
        Me.gbScheduleTime.Controls.Add(Me.lblStartDate)
        Me.gbScheduleTime.Controls.Add(Me.dtpStartDate)
        Me.gbScheduleTime.Controls.Add(Me.ddlFrequency)
        Me.gbScheduleTime.Location = New System.Drawing.Point(493, 147)
        Me.gbScheduleTime.Name = "gbScheduleTime"
        Me.gbScheduleTime.Size = New System.Drawing.Size(291, 115)
        Me.gbScheduleTime.TabIndex = 14
        Me.gbScheduleTime.TabStop = False
        Me.gbScheduleTime.Text = "Schedule a Time to Run"
        Me.ToolTip1.SetToolTip(Me.gbScheduleTime, "3 - Configure job schedule")
        '
        'rbSchedule
        '
        Me.rbSchedule.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbSchedule.AutoSize = True
        Me.rbSchedule.Location = New System.Drawing.Point(14, 41)
        Me.rbSchedule.Name = "rbSchedule"
        Me.rbSchedule.Size = New System.Drawing.Size(14, 13)
        Me.rbSchedule.TabIndex = 14
        Me.rbSchedule.TabStop = True
        Me.rbSchedule.UseVisualStyleBackColor = True
        '
        'lblStartTime
        '
        Me.lblStartTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(35, 22)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(33, 13)
        Me.lblStartTime.TabIndex = 15
        Me.lblStartTime.Text = "Time:"
        '
        'dtpStartTime
        '
        Me.dtpStartTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpStartTime.Location = New System.Drawing.Point(38, 38)
        Me.dtpStartTime.Name = "dtpStartTime"
        Me.dtpStartTime.ShowUpDown = True
        Me.dtpStartTime.Size = New System.Drawing.Size(148, 20)
        Me.dtpStartTime.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.dtpStartTime, "Scheduled daily/weekly/monthly execution will occur at this time")
        '
        'lblFrequency
        '
        Me.lblFrequency.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFrequency.AutoSize = True
        Me.lblFrequency.Location = New System.Drawing.Point(189, 22)
        Me.lblFrequency.Name = "lblFrequency"
        Me.lblFrequency.Size = New System.Drawing.Size(60, 13)
        Me.lblFrequency.TabIndex = 13
        Me.lblFrequency.Text = "Frequency:"
        '
        'lblStartDate
        '
        Me.lblStartDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStartDate.AutoSize = True
        Me.lblStartDate.Location = New System.Drawing.Point(35, 66)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(58, 13)
        Me.lblStartDate.TabIndex = 12
        Me.lblStartDate.Text = "Start Date:"
        '
        'dtpStartDate
        '
        Me.dtpStartDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpStartDate.Location = New System.Drawing.Point(38, 82)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(240, 20)
        Me.dtpStartDate.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.dtpStartDate, "Date to start next processing job")
        '
        'ddlFrequency
        '
        Me.ddlFrequency.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ddlFrequency.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlFrequency.FormattingEnabled = True
        Me.ddlFrequency.Items.AddRange(New Object() {"Hourly", "Daily", "Mon - Fri", "Weekly", "Monthly"})
        Me.ddlFrequency.Location = New System.Drawing.Point(192, 38)
        Me.ddlFrequency.Name = "ddlFrequency"
        Me.ddlFrequency.Size = New System.Drawing.Size(86, 21)
        Me.ddlFrequency.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.ddlFrequency, "How often should this job execute?")
        '
        'gbCommandLine
        '
        Me.gbCommandLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbCommandLine.Controls.Add(Me.txtCmdArguments)
        Me.gbCommandLine.Location = New System.Drawing.Point(493, 292)
        Me.gbCommandLine.Name = "gbCommandLine"
        Me.gbCommandLine.Size = New System.Drawing.Size(291, 62)
        Me.gbCommandLine.TabIndex = 18
        Me.gbCommandLine.TabStop = False
        Me.gbCommandLine.Text = "Command Line Arguments"
        Me.ToolTip1.SetToolTip(Me.gbCommandLine, "4 - Configure additional command line parameters")
        '
        'txtCmdArguments
        '
        Me.txtCmdArguments.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCmdArguments.Location = New System.Drawing.Point(14, 27)
        Me.txtCmdArguments.Name = "txtCmdArguments"
        Me.txtCmdArguments.Size = New System.Drawing.Size(264, 20)
        Me.txtCmdArguments.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.txtCmdArguments, "Additional command line arguments to pass to job file. Use to pre-set index value" & _
                "s, enable logging or override job settings.")
        '
        'gbAdmin
        '
        Me.gbAdmin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbAdmin.Controls.Add(Me.cbExtendedLogs)
        Me.gbAdmin.Controls.Add(Me.cmdEmail)
        Me.gbAdmin.Location = New System.Drawing.Point(493, 5)
        Me.gbAdmin.Name = "gbAdmin"
        Me.gbAdmin.Size = New System.Drawing.Size(291, 65)
        Me.gbAdmin.TabIndex = 9
        Me.gbAdmin.TabStop = False
        Me.gbAdmin.Text = "Administration"
        Me.ToolTip1.SetToolTip(Me.gbAdmin, "6 - Configure notification settings")
        '
        'cbExtendedLogs
        '
        Me.cbExtendedLogs.Location = New System.Drawing.Point(192, 17)
        Me.cbExtendedLogs.Name = "cbExtendedLogs"
        Me.cbExtendedLogs.Size = New System.Drawing.Size(86, 37)
        Me.cbExtendedLogs.TabIndex = 9
        Me.cbExtendedLogs.Text = "E&xtended Logging"
        Me.ToolTip1.SetToolTip(Me.cbExtendedLogs, "Check to include extended processing data to Application Event Log. Errors are alw" & _
                "ays logged.")
        Me.cbExtendedLogs.UseVisualStyleBackColor = True
        '
        'cmdEmail
        '
        Me.cmdEmail.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.email
        Me.cmdEmail.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEmail.Location = New System.Drawing.Point(16, 22)
        Me.cmdEmail.Name = "cmdEmail"
        Me.cmdEmail.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.cmdEmail.Size = New System.Drawing.Size(160, 30)
        Me.cmdEmail.TabIndex = 8
        Me.cmdEmail.Tag = ""
        Me.cmdEmail.Text = "E&mail Notifications"
        Me.ToolTip1.SetToolTip(Me.cmdEmail, "Send SMTP email notifications to administrators when a process fails")
        Me.cmdEmail.UseVisualStyleBackColor = True
        '
        'cmdSaveChanges
        '
        Me.cmdSaveChanges.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveChanges.Image = Global.JalnoNixServiceConfig.My.Resources.Resources.accept
        Me.cmdSaveChanges.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSaveChanges.Location = New System.Drawing.Point(499, 361)
        Me.cmdSaveChanges.Name = "cmdSaveChanges"
        Me.cmdSaveChanges.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.cmdSaveChanges.Size = New System.Drawing.Size(279, 30)
        Me.cmdSaveChanges.TabIndex = 22
        Me.cmdSaveChanges.Text = "&Save Changes"
        Me.ToolTip1.SetToolTip(Me.cmdSaveChanges, "Save changes to service settings and restart service")
        Me.cmdSaveChanges.UseVisualStyleBackColor = True
        '
        'txtJobTimeout
        '
        Me.txtJobTimeout.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtJobTimeout.Location = New System.Drawing.Point(721, 268)
        Me.txtJobTimeout.MaxLength = 3
        Me.txtJobTimeout.Name = "txtJobTimeout"
        Me.txtJobTimeout.Size = New System.Drawing.Size(50, 20)
        Me.txtJobTimeout.TabIndex = 24
        Me.txtJobTimeout.Text = "60"
        Me.ToolTip1.SetToolTip(Me.txtJobTimeout, "Job Delay in minutes")
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusStripService, Me.StatusStripSchedule})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 411)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.StatusStrip1.Size = New System.Drawing.Size(792, 22)
        Me.StatusStrip1.TabIndex = 12
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'StatusStripService
        '
        Me.StatusStripService.AutoSize = False
        Me.StatusStripService.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.StatusStripService.Name = "StatusStripService"
        Me.StatusStripService.Size = New System.Drawing.Size(320, 17)
        Me.StatusStripService.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.StatusStripService.ToolTipText = "Current Service Status"
        '
        'StatusStripSchedule
        '
        Me.StatusStripSchedule.AutoSize = False
        Me.StatusStripSchedule.Name = "StatusStripSchedule"
        Me.StatusStripSchedule.Size = New System.Drawing.Size(320, 17)
        '
        'tmrServiceHeartbeat
        '
        Me.tmrServiceHeartbeat.Interval = 5000
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblJobTimeout
        '
        Me.lblJobTimeout.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblJobTimeout.AutoSize = True
        Me.lblJobTimeout.Location = New System.Drawing.Point(647, 271)
        Me.lblJobTimeout.Name = "lblJobTimeout"
        Me.lblJobTimeout.Size = New System.Drawing.Size(68, 13)
        Me.lblJobTimeout.TabIndex = 25
        Me.lblJobTimeout.Text = "Job Timeout:"
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 433)
        Me.Controls.Add(Me.lblJobTimeout)
        Me.Controls.Add(Me.txtJobTimeout)
        Me.Controls.Add(Me.cmdSaveChanges)
        Me.Controls.Add(Me.gbAdmin)
        Me.Controls.Add(Me.gbCommandLine)
        Me.Controls.Add(Me.gbScheduleTime)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.gbScheduleInterval)
        Me.Controls.Add(Me.gbServiceAccount)
        Me.Controls.Add(Me.gbConfigFile)
        Me.Controls.Add(Me.gbServiceControl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(800, 460)
        Me.Name = "FormMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Service Control and Options"
        Me.gbConfigFile.ResumeLayout(False)
        Me.gbServiceAccount.ResumeLayout(False)
        Me.gbScheduleInterval.ResumeLayout(False)
        Me.gbScheduleInterval.PerformLayout()
        Me.gbServiceControl.ResumeLayout(False)
        Me.gbScheduleTime.ResumeLayout(False)
        Me.gbScheduleTime.PerformLayout()
        Me.gbCommandLine.ResumeLayout(False)
        Me.gbCommandLine.PerformLayout()
        Me.gbAdmin.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbConfigFile As System.Windows.Forms.GroupBox
    Friend WithEvents gbServiceAccount As System.Windows.Forms.GroupBox
    Friend WithEvents gbScheduleInterval As System.Windows.Forms.GroupBox
    Friend WithEvents cmdAddJobFile As System.Windows.Forms.Button
    Friend WithEvents gbServiceControl As System.Windows.Forms.GroupBox
    Friend WithEvents cmdServiceStart As System.Windows.Forms.Button
    Friend WithEvents cmdServiceStop As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdRemoveJobFile As System.Windows.Forms.Button
    Friend WithEvents ddlDailyUnits As System.Windows.Forms.ComboBox
    Friend WithEvents txtDailyValue As System.Windows.Forms.TextBox
    Friend WithEvents tmrServiceHeartbeat As System.Windows.Forms.Timer
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusStripService As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ddlServiceAccount As System.Windows.Forms.ComboBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ListViewJobFiles As System.Windows.Forms.ListView
    Friend WithEvents ColumnJobStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnJobFilePath As System.Windows.Forms.ColumnHeader
    Friend WithEvents gbScheduleTime As System.Windows.Forms.GroupBox
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblFrequency As System.Windows.Forms.Label
    Friend WithEvents lblStartDate As System.Windows.Forms.Label
    Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents ddlFrequency As System.Windows.Forms.ComboBox
    Friend WithEvents rbInterval As System.Windows.Forms.RadioButton
    Friend WithEvents lblDailyFrequency As System.Windows.Forms.Label
    Friend WithEvents rbSchedule As System.Windows.Forms.RadioButton
    Friend WithEvents gbCommandLine As System.Windows.Forms.GroupBox
    Friend WithEvents txtCmdArguments As System.Windows.Forms.TextBox
    Friend WithEvents gbAdmin As System.Windows.Forms.GroupBox
    Friend WithEvents cbExtendedLogs As System.Windows.Forms.CheckBox
    Friend WithEvents cmdEmail As System.Windows.Forms.Button
    Friend WithEvents cmdServiceInstall As System.Windows.Forms.Button
    Friend WithEvents cmdServiceUninstall As System.Windows.Forms.Button
    Friend WithEvents StatusStripSchedule As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ColumnJobLastRun As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnJobPID As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnJobStep As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnJobBatch As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdRestartJob As System.Windows.Forms.Button
    Friend WithEvents cmdStopJob As System.Windows.Forms.Button
    Friend WithEvents cmdSystemServices As System.Windows.Forms.Button
    Friend WithEvents cmdWebService As System.Windows.Forms.Button
    Friend WithEvents cmdSaveChanges As System.Windows.Forms.Button
    Friend WithEvents lblJobTimeout As System.Windows.Forms.Label
    Friend WithEvents txtJobTimeout As System.Windows.Forms.TextBox

End Class
