' Schedules and supervises one batch job whose settings live under the service's registry key, and
' launches it through an external executable on a background thread. The constructor loads the
' settings, starts a six-second status timer, and then arms one of two timers: the repeating poll
' timer for minute or hour jobs, or a one-shot countdown to the first calendar start, which in
' turn arms the repeating timer. On each tick the registry run state and the frequency rules
' decide whether to recycle the job, sometimes after a delay timer. RecycleJob kills a previous
' process that is still alive and calls StartServerProcess, whose worker writes the new PID and
' start time back to the registry.
Imports Microsoft.Win32
Imports System.Timers
Imports System.IO
Imports System.ComponentModel


Public Class ServiceJob

    ''' <summary>
    ''' Interval constants in milliseconds, as the timers use them: a day is 24*60*60*1000 =
    ''' 86,400,000 and a week is seven days, 604,800,000.
    ''' </summary>
    Private Const constDay As Long = 86400000 '24 hours
    Private Const constWeek As Long = 604800000
    Private Const constMinute As Long = 60000
    Private Const constHour As Long = 3600000

    Private _strServiceName As String 'Name of service (jalnonix)
    Private _strJobName As String 'Load job name from past to function
    ''' <summary>
    ''' PID of the last launched process. It stays 0 until the worker thread sets it, and RecycleJob
    ''' treats 0 as nothing to kill.
    ''' </summary>
    Private _intPID As Integer = 0 'Process running
    Private _intHandle As IntPtr 'OS Handle
    Private _strJobPath As String 'Path of job to run
    Private _strCmdArguments As String
    ''' <summary>
    ''' True until StartServerProcess first runs. While it is true, the daily tick skips its checkin
    ''' checks and recycles directly, and RecycleJob skips the kill check.
    ''' </summary>
    Private _boolJobFirstRun As Boolean = True 'Primary run
    Private _boolEnableAppLog As Boolean 'Log everything to event viewer
    Private _strFrequency As String  'Text - Mon-Fri/ever month etx..
    ''' <summary>
    ''' True selects minute or hour polling with JobTimer. False selects the calendar schedule named
    ''' by _strFrequency, with a first-run countdown.
    ''' </summary>
    Private _boolFrequencyDaily As Boolean 'In hours/minutes
    Private _strFrequencyUnits As String 'In minutes or hours
    Private _intFrequencyValue As Integer 'Poll every how few units?
    ''' <summary>
    ''' Repeat period of JobTimer in ms, set by GetJobTimers; for example, FrequencyValue 15 with
    ''' units "Minutes" gives 900,000.
    ''' </summary>
    Private _lngInterval As Long 'actual interval in miliseconds
    ''' <summary>
    ''' Seconds to wait before a recycle in daily mode. The countdown path multiplies it by 1000 and
    ''' the poll path by 5000.
    ''' </summary>
    Private _intJobDelay As Integer
    ''' <summary>
    ''' Set when the registry run state is 2. While it is set and the process runs, GetJobRunState
    ''' reports 2, and the next recycle reloads settings and timers.
    ''' </summary>
    Private _boolJobPaused As Boolean
    Private _dateStartDate, _dateStartTime As DateTime  'in utc
    ''' <summary>
    ''' Filled from the LastCheck value by UpdateCheckinTime; the daily tick measures the minutes
    ''' elapsed since this time.
    ''' </summary>
    Private _dateLastCheckin As DateTime
    Private _strRetriesBeforeKill As String 'Paremeter passed via service API
    Private _intRetryCounter As Integer = 0 'Number of time job failed to respond
    ''' <summary>
    ''' Minutes a job may run before a tick restarts it. GetJobSettings replaces the initial 1440
    ''' with the registry value or with 10.
    ''' </summary>
    Private _lngMintuesToRecycle As Long = 1440 'Mintues to wait before we try to terminate
    Private _intRecycleDelay As Integer = 60

    ''' <summary>
    ''' JobTimer repeats at _lngInterval. JobStartCountdownTimer fires once at the first calendar
    ''' start, JobDelayTimer fires once to run a postponed recycle, and BatchStatusTimer refreshes
    ''' batch info.
    ''' </summary>
    Private WithEvents JobTimer As System.Timers.Timer = New Timer
    Private WithEvents JobStartCountdownTimer As System.Timers.Timer = New Timer
    Private WithEvents JobDelayTimer As System.Timers.Timer = New Timer
    Private WithEvents BatchStatusTimer As System.Timers.Timer = New Timer

    Private myBgw As BackgroundWorker
    Private myProcessInfo As ProcessStartInfo
    Private myProcess As Process

    Public Property ProcessID As Integer
        Get
            Return _intPID
        End Get
        Set(value As Integer)
            _intPID = value
        End Set
    End Property

    Public ReadOnly Property StartDate
        Get
            Return _dateStartDate
        End Get
    End Property
    Public ReadOnly Property StartTime
        Get
            Return _dateStartTime
        End Get
    End Property
    Public ReadOnly Property Frequency As String
        Get
            Return _strFrequency
        End Get
    End Property
    Public ReadOnly Property FrequencyDaily As Boolean
        Get
            Return _boolFrequencyDaily
        End Get
    End Property
    Public ReadOnly Property FrequencyValue As Integer
        Get
            Return _intFrequencyValue
        End Get
    End Property
    Public ReadOnly Property FrequencyUnits As String
        Get
            Return _strFrequencyUnits
        End Get
    End Property
    Public ReadOnly Property JobPath As String
        Get
            Return _strJobPath
        End Get
    End Property
    Public ReadOnly Property CmdArguments As String
        Get
            Return _strCmdArguments
        End Get
    End Property
    Public ReadOnly Property MyJobName As String
        Get
            Return _strJobName
        End Get
    End Property

    ''' <summary>
    ''' Settings must be loaded before GetJobTimers, because the choice of timer and the intervals
    ''' depend on the frequency fields. The status timer runs apart from the job's schedule.
    ''' </summary>
    Public Sub New(ByVal JobName As String, ByVal JobDelay As Integer)
        Me._strJobName = JobName 'JalnoNix Batch Job Name
        Me._intJobDelay = JobDelay 'Delay in running job
        Me._strServiceName = strOEM & "Service" 'The name of the service goes to MAIN
        Me._intPID = 0
        GetJobSettings(JobName)
        ' 6000 ms, so batch info is refreshed every six seconds even while the job is idle.
        BatchStatusTimer.Interval = 6000
        BatchStatusTimer.AutoReset = True
        BatchStatusTimer.Enabled = True
        BatchStatusTimer.Start()
        GetJobTimers(JobName)
    End Sub
    Private Sub JobStartCountdownTimer_Elapsed(pSender As Object, pArgs As ElapsedEventArgs) Handles JobStartCountdownTimer.Elapsed
        'Make our first/last run, so we update our state to ready
        JobStartCountdownTimer.Stop()
        JobStartCountdownTimer.Enabled = False
        ' Only run state 1 launches the job. JobTimer is armed below in every case, so later ticks
        ' can still pick the job up.
        If GetJobRunState() = 1 Then
            If Me._intJobDelay > 0 AndAlso Me._boolFrequencyDaily = True Then
                JobDelayTimer.AutoReset = False
                ' Example: JobDelay 3 gives a one-shot wait of 3,000 ms before RecycleJob.
                JobDelayTimer.Interval = Me._intJobDelay * 1000
                JobDelayTimer.Enabled = True
                JobDelayTimer.Start()
            Else
                RecycleJob()
            End If
        End If
        ' After the first calendar start the schedule becomes periodic, using the _lngInterval
        ' that GetJobTimers set, e.g. 86,400,000 for Daily or 3,600,000 for Hourly.
        JobTimer.Interval = _lngInterval
        JobTimer.AutoReset = True
        JobTimer.Enabled = True
        JobTimer.Start()
    End Sub
    ''' <summary>
    ''' AutoReset is False, so this runs once per arming and performs the postponed recycle.
    ''' </summary>
    Private Sub JobDelayTimer_Elapsed(pSender As Object, pArgs As ElapsedEventArgs) Handles JobDelayTimer.Elapsed
        JobDelayTimer.Stop()
        JobDelayTimer.Enabled = False
        RecycleJob()
    End Sub

    ''' <summary>
    ''' Decides on each periodic tick whether to relaunch. boolSkipRecycle stays False unless a rule
    ''' below keeps the current run, so calendar frequencies with no case here, such as "Daily" or
    ''' "Weekly", recycle on every tick.
    ''' </summary>
    Private Sub JobTimer_Elapsed(pSender As Object, pArgs As ElapsedEventArgs) Handles JobTimer.Elapsed
        'Sanity Check now
        Dim boolSkipRecycle As Boolean = False
        UpdateBatchInfo(Me._strJobName)
        Dim dTimeDifference As TimeSpan
        If GetJobRunState() = 1 Then 'On/Enabled
            If Me._boolFrequencyDaily = True Then
                ' Before the first launch these checks are skipped and the job recycles straight
                ' away.
                If Not Me._boolJobFirstRun Then
                    UpdateCheckinTime()
                    ' Worked case with a 10-minute limit and a checkin 4 minutes ago: a running
                    ' process is kept, and one that has exited is logged and relaunched. At 12
                    ' minutes the job is relaunched regardless, and under one minute it is kept.
                    dTimeDifference = Now.Subtract(_dateLastCheckin)
                    If dTimeDifference.TotalMinutes > Me._lngMintuesToRecycle Then
                        'Need to restart
                    Else
                        If dTimeDifference.TotalMinutes > 1 Then
                            If ProcessIsRunning(_intPID) Then
                                'Still running
                                boolSkipRecycle = True
                            Else
                                'Log the error, it is no longer running
                                AddToAppLog("Process Terminated Unexpectedly PID: " & _intPID.ToString, _strJobPath, EventLogEntryType.Error, True)
                            End If
                        Else
                            boolSkipRecycle = True
                        End If
                    End If
                End If
            Else
                ' Weekends are skipped for "Mon - Fri". "Monthly" recycles only on the day of
                ' month of StartDate; for example, a StartDate on the 5th recycles on the 5th.
                Select Case Me._strFrequency
                    Case "Mon - Fri"
                        If (DateTime.Now.DayOfWeek.ToString = "Sunday") Or (DateTime.Now.DayOfWeek.ToString = "Saturday") Then boolSkipRecycle = True
                    Case "Monthly"
                        If DateTime.Now.Day = Me._dateStartDate.Day Then
                            'Normal restart time
                        Else
                            boolSkipRecycle = True
                        End If
                    Case "Hourly"
                        ' "Hourly" keeps a running process only when its JobRun start time parses
                        ' and lies within the limit. A stopped process, or a JobRun that does not
                        ' parse, leads to a recycle.
                        If ProcessIsRunning(Me.ProcessID) Then
                            'See if we can get the regvalue of JobRun
                            Dim strJobRun As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & MyJobName, "JobRun", "")
                            Dim dStartTime As DateTime
                            If (DateTime.TryParse(strJobRun, dStartTime)) Then
                                'Compare to see if start time is less than now
                                Dim DeltaTime = DateTime.Now.Subtract(dStartTime)
                                'If the job has been running over the time limit, restart it
                                If DeltaTime.TotalMinutes > Me._lngMintuesToRecycle Then
                                    'Need to retart
                                Else
                                    boolSkipRecycle = True
                                End If
                            End If
                        End If

                End Select
            End If
            If Not boolSkipRecycle Then
                If Me._intJobDelay > 0 AndAlso Me._boolFrequencyDaily = True Then
                    JobDelayTimer.AutoReset = False
                    ' Here the delay is five times longer than at the first start: JobDelay 3
                    ' gives 15,000 ms.
                    JobDelayTimer.Interval = Me._intJobDelay * 5 * 1000
                    JobDelayTimer.Enabled = True
                    JobDelayTimer.Start()
                Else
                    RecycleJob()
                End If
            End If
        End If
        ' Stopping and starting again restarts the countdown, so the next tick comes a full
        ' _lngInterval after this handler ends.
        JobTimer.Enabled = False
        JobTimer.Stop()
        JobTimer.Enabled = True
        JobTimer.Start()
    End Sub
    Private Sub BatchStatusTimer_Elapsed(pSender As Object, pArgs As ElapsedEventArgs) Handles BatchStatusTimer.Elapsed
        UpdateBatchInfo(Me._strJobName)
    End Sub

#Region "Timer Events"

    ''' <summary>
    ''' Returns False if the job file is missing or an exception occurs, and otherwise returns the
    ''' result of StartServerProcess. A process from an earlier launch that is still alive is killed
    ''' and logged first.
    ''' </summary>
    Private Function RecycleJob() As Boolean
        Try
            'Sanity Check
            If Not File.Exists(Me._strJobPath) Then
                'missing file
                AddToAppLog("Job File Is Missing (RunJob)", Me._strJobPath, EventLogEntryType.Error, True)
                Return False
            End If

            'If First run, do not check
            If Not (_boolJobFirstRun Or (_intPID = 0)) Then

                'Make sure it is not running
                If ProcessIsRunning(_intPID) Then
                    'Kill the previous process
                    KillProcess(_intPID)
                    AddToAppLog("Previous job did not terminate gracefully. Ending process and retrying." & vbCrLf & "Terminated Process ID: " & _intPID.ToString, _strJobPath, EventLogEntryType.Error, True)
                End If
            End If

            ' A paused job is resumed here: settings are reread and timers rearmed, so registry
            ' changes made while it was paused take effect.
            If Me._boolJobPaused = True Then
                'If we are un pausing the jobs, update the timer & settings
                GetJobSettings(Me._strJobName)
                GetJobTimers(Me._strJobName)
            End If
            Return StartServerProcess()
        Catch ex As Exception
            ' Err reflects the caught exception, so its number and description describe ex.
            AddToAppLog("Unexpected error during Recycle Job." & vbCrLf & Err.Number.ToString & " - " & Err.Description, _strJobName, EventLogEntryType.Error, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads RunState from the job key; CInt of a missing value gives 0, which counts as disabled.
    ''' A paused job whose process still runs returns 2 at once; otherwise the registry value is
    ''' returned as stored, after 0 disables the job and 2 disables it and marks it paused. If the
    ''' key cannot be opened, the exception from GetValue leaves this function, and the key is
    ''' closed in Finally either way.
    ''' </summary>
    Private Function GetJobRunState() As Integer
        ' 0 = Disabled, 1 Enabled, 2 Enabled & Running
        Dim runState As Integer = -1
        Dim JobRunStateKey As RegistryKey = Nothing
        Try
            JobRunStateKey = GetKey(MyJobName)
            runState = CInt(JobRunStateKey.GetValue("RunState"))
            If Me._boolJobPaused = True And ProcessIsRunning(_intPID) Then 'If Paused, then when job ends do not run
                'Enabled - Already Running
                Return 2
            Else
                Select Case runState
                    Case 0
                        'Disabled
                        EnableDisableJob(Me._strJobName, False)
                    Case 1
                        'Enabled
                    Case 2
                        'Now running
                        EnableDisableJob(Me._strJobName, False)
                        _boolJobPaused = True
                    Case Else
                        'Disabled (default)
                End Select

            End If
            Return runState
        Finally
            If JobRunStateKey IsNot Nothing Then JobRunStateKey.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes RunState to the registry, then enables the job for 1 and disables it for any other
    ''' value.
    ''' </summary>
    Private Function SetJobRunState(ByVal NewRunState As Integer) As Boolean
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & Me._strJobName, "RunState", NewRunState)
        If NewRunState = 1 Then
            'Enabling so restart job
            EnableDisableJob(Me._strJobName, True)
        Else 'Disabling if not already disabled 
            EnableDisableJob(Me._strJobName, False)
        End If

    End Function

    ''' <summary>
    ''' Builds the command line and hands the launch to a new BackgroundWorker, so True means the
    ''' launch was queued, not that the process started. The PID is known only once MyBgw_DoWork
    ''' runs.
    ''' </summary>
    Public Function StartServerProcess() As Boolean
        'Start the job in its own process
        myProcess = New Process
        myProcessInfo = New ProcessStartInfo
        myBgw = New BackgroundWorker
        AddHandler myBgw.DoWork, AddressOf MyBgw_DoWork
        Try
            Dim strArgument As String = ""
            ' Daily jobs pass the job name: name "Nightly" with arguments "-x" gives /v:"Nightly"
            ' -x. Calendar jobs pass /h /c: with the quoted job path instead.
            If Me._boolFrequencyDaily = True Then
                UpdateCheckinTime()
                EnableDisableJob(Me._strJobName, True)
                If Me._strCmdArguments = "" Then
                    strArgument = "/v:""" & _strJobName & """"
                Else
                    strArgument = "/v:""" & _strJobName & """ " & Me._strCmdArguments
                End If
            Else
                If Me._strCmdArguments = "" Then
                    strArgument = "/h /c:""" & Me._strJobPath & """"
                Else
                    strArgument = "/h /c:""" & Me._strJobPath & """ " & Me._strCmdArguments
                End If
            End If
            myProcessInfo.FileName = GetJalnoNixPath()
            myProcessInfo.Arguments = strArgument


            ' Cleared before the worker runs, so the next tick treats the job as launched and
            ' applies the checkin checks.
            _boolJobPaused = False
            _boolJobFirstRun = False
            If _boolEnableAppLog Then
                AddToAppLog("Job Started At: " & DateTime.Now.ToString & vbCrLf & "Command Line: " & myProcessInfo.FileName & " " & myProcessInfo.Arguments.ToString, _strJobPath, EventLogEntryType.Information, False)
            End If
            ' Each call creates a fresh worker and handler, so launches from different calls never
            ' share a worker.
            myBgw.RunWorkerAsync(myProcessInfo)
        Catch ex As Exception
            AddToAppLog("Failed To Start Job: " & DateTime.Now.ToString & vbCrLf & ex.Message, _strJobPath, EventLogEntryType.Error, True)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Runs on a worker thread. Shell execution is turned off before the start, then the PID is
    ''' stored and JobStatusUpadate writes the start time and PID. Launch failures are logged here,
    ''' because StartServerProcess has already returned.
    ''' </summary>
    Private Sub MyBgw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim myProcessInfo As ProcessStartInfo = TryCast(e.Argument, ProcessStartInfo)
        If myProcessInfo IsNot Nothing Then
            Try
                myProcessInfo.UseShellExecute = False
                myProcess = Process.Start(myProcessInfo)
                _intPID = myProcess.Id
                JobStatusUpadate(DateTime.Now, _strJobName, _intPID)
            Catch ex As Exception
                AddToAppLog("Failed To Start Job: " & DateTime.Now.ToString & vbCrLf & ex.Message, _strJobPath, EventLogEntryType.Error, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Does not kill the process. It disables the job timers and the job, waits one second and one
    ''' more if needed, and returns True only if the process has ended by then; BatchStatusTimer
    ''' keeps running.
    ''' </summary>
    Public Function StopServerProcess() As Boolean
        'Stops the timers, disables the job and reports whether the process has ended

        JobTimer.Enabled = False
        JobStartCountdownTimer.Enabled = False
        JobDelayTimer.Enabled = False
        EnableDisableJob(Me._strJobName, False)
        _boolJobPaused = False
        Threading.Thread.Sleep(1000)

        If ProcessIsRunning(_intPID) Then
            Threading.Thread.Sleep(1000)
        End If
        Return Not ProcessIsRunning(_intPID)

    End Function
#End Region


#Region "Job Settings"
    ''' <summary>
    ''' Reads every job setting from the job's registry key; Convert.ToBoolean and Convert.ToInt32
    ''' turn a missing value into False and 0. On an exception it returns False, with fields read
    ''' before the failure updated and later ones unchanged. On success it also stamps LastCheck
    ''' under HKCU with the current time, which UpdateCheckinTime later reads.
    ''' </summary>
    Private Function GetJobSettings(ByVal JobName As String) As Boolean


        Dim MyJobKey As RegistryKey
        Try
            MyJobKey = GetKey(JobName)

            Me._strFrequency = MyJobKey.GetValue("Frequency")
            Me._boolFrequencyDaily = Convert.ToBoolean(MyJobKey.GetValue("FrequencyDaily"))

            Me._strFrequencyUnits = MyJobKey.GetValue("FrequencyUnits")
            Me._intFrequencyValue = Convert.ToInt32(MyJobKey.GetValue("FrequencyValue"))
            Me._strJobPath = MyJobKey.GetValue("Path")
            Me._dateStartDate = ParseDate(CStr(MyJobKey.GetValue("StartDate")))
            Me._dateStartTime = ParseDate(CStr(MyJobKey.GetValue("StartTime")))
            Me._strCmdArguments = MyJobKey.GetValue("CmdArguments")
            Me._boolEnableAppLog = MyJobKey.GetValue("EnableAppLog")
            Me._strRetriesBeforeKill = MyJobKey.GetValue("RetriesBeforeKill")

            If Me._intRecycleDelay < 60 Then 'Minimum
                Me._intRecycleDelay = 60
            End If
            ' Examples: an empty value, "abc" or "0" gives 10 minutes, while "30" gives 30.
            If String.IsNullOrEmpty(_strRetriesBeforeKill) Then
                Me._lngMintuesToRecycle = 10 'Default
            Else
                If IsNumeric(_strRetriesBeforeKill) Then
                    Me._lngMintuesToRecycle = CLng(Me._strRetriesBeforeKill)
                    If Me._lngMintuesToRecycle = 0 Then 'or empty set default
                        Me._lngMintuesToRecycle = 10
                    End If
                Else
                    Me._lngMintuesToRecycle = 10
                End If
            End If
            boolEmailEnabled = IsEmailEnabled()
            Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & strOEM & "\" & _strJobName, "LastCheck", Now.ToString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Daily mode arms the repeating JobTimer directly. Calendar mode works out the wait until the
    ''' first start from dTimeOfDay, which is the start time of day minus now and turns negative
    ''' once that time has passed today, and from the days until StartDate, clamped at 0. It then
    ''' arms the one-shot countdown, which arms JobTimer later.
    ''' </summary>
    Private Sub GetJobTimers(ByVal JobName As String)
        Dim dTimeOfDay As TimeSpan 'Time of day eg: 12:00 am
        Dim dDateDiff As TimeSpan  'Date of day eg: 1/1/2012
        Dim tempstartDateTime As DateTime
        If Me._boolFrequencyDaily = True Then 'Minutes / Hours
            ' A zero or negative FrequencyValue falls back to one minute; for example, 2 "Hours"
            ' gives 7,200,000.
            If Me._intFrequencyValue <= 0 Then 'Default
                _lngInterval = constMinute
            Else
                Select Case _strFrequencyUnits
                    Case "Minutes"
                        _lngInterval = Me._intFrequencyValue * constMinute
                    Case "Hours"
                        _lngInterval = Me._intFrequencyValue * constHour
                End Select
            End If
            JobTimer.Interval = _lngInterval
            JobTimer.AutoReset = True
            JobTimer.Enabled = True
            JobTimer.Start()
        Else 'Else hourly, daily, weekly, monthly (otherwise)

            ' Default repeat for Daily, Mon - Fri and Monthly; Hourly and Weekly replace it below.
            _lngInterval = constDay 'Fire it every day so we can reenage it the next day

            dTimeOfDay = Me._dateStartTime.TimeOfDay.Subtract(DateTime.Now.TimeOfDay)
            dDateDiff = Me._dateStartDate.Date - DateTime.Now.Date
            If dDateDiff.TotalDays < 0 Then
                dDateDiff = New TimeSpan(0)
            End If
            Select Case Me._strFrequency
                Case "Hourly"
                    _lngInterval = constHour 'That way we pass every hour. 
                    'Each minute of the hour 
                    If dTimeOfDay.TotalMilliseconds <= 0 Then 'Negative make it positive
                        tempstartDateTime = DateTime.Now
                        tempstartDateTime = New DateTime(tempstartDateTime.Year, tempstartDateTime.Month, tempstartDateTime.Day, tempstartDateTime.Hour, Me._dateStartTime.Minute, Me._dateStartTime.Second)
                        If tempstartDateTime <= DateTime.Now Then
                            tempstartDateTime = DateAdd(DateInterval.Hour, 1, tempstartDateTime)
                        End If
                        dTimeOfDay = tempstartDateTime.Subtract(DateTime.Now)

                    End If
                    JobStartCountdownTimer.Interval = dTimeOfDay.TotalMilliseconds
                    ' With StartDate ahead the raw offset is used. Two days ahead, start 08:00,
                    ' now 10:00 gives 2*86,400,000 - 7,200,000 = 165,600,000 ms, which is 46
                    ' hours.
                    If dDateDiff.TotalDays > 0 Then 'Start Date ahead
                        dTimeOfDay = Me._dateStartTime.TimeOfDay.Subtract(DateTime.Now.TimeOfDay)
                        JobStartCountdownTimer.Interval = dDateDiff.TotalDays * constDay + dTimeOfDay.TotalMilliseconds
                    End If
                    AddToAppLog("Job delay: " & dTimeOfDay.TotalMilliseconds.ToString, JobName, EventLogEntryType.Information, False)
                Case "Daily"
                    'Poll once every day
                    If ((dTimeOfDay.TotalMilliseconds < 0) And (dDateDiff.TotalDays = 0)) Then
                        JobStartCountdownTimer.Interval = constDay + dTimeOfDay.TotalMilliseconds
                    Else
                        ' Otherwise the wait is the offset plus whole days: StartDate tomorrow,
                        ' start 08:00, now 06:00 gives 2 h + 24 h.
                        JobStartCountdownTimer.Interval = dTimeOfDay.TotalMilliseconds + (dDateDiff.TotalDays * constDay)
                    End If


                Case "Mon - Fri"
                    ''Poll on weekdays and the start day/time 
                    Select Case Now.DayOfWeek.ToString

                        ' Each weekend case targets Monday at the start time. Friday after the
                        ' start time waits three days minus the elapsed part, Saturday waits two
                        ' days either way, and Sunday waits one day.
                        Case "Friday"
                            'should run on monday
                            If dTimeOfDay.TotalMilliseconds < 0 Then

                                JobStartCountdownTimer.Interval = 2 * constDay + (constDay + dTimeOfDay.TotalMilliseconds)
                            Else

                                JobStartCountdownTimer.Interval = dTimeOfDay.TotalMilliseconds

                            End If

                        Case "Saturday"
                            If dTimeOfDay.TotalMilliseconds < 0 Then

                                JobStartCountdownTimer.Interval = constDay + (constDay + dTimeOfDay.TotalMilliseconds)
                            Else
                                JobStartCountdownTimer.Interval = 2 * constDay + dTimeOfDay.TotalMilliseconds

                            End If

                        Case "Sunday"
                            If dTimeOfDay.TotalMilliseconds < 0 Then

                                JobStartCountdownTimer.Interval = constDay + dTimeOfDay.TotalMilliseconds
                            Else

                                JobStartCountdownTimer.Interval = constDay + dTimeOfDay.TotalMilliseconds
                            End If
                        Case Else                 'Monday - Thursday Run Normal
                            If dTimeOfDay.TotalMilliseconds < 0 Then

                                JobStartCountdownTimer.Interval = constDay + dTimeOfDay.TotalMilliseconds
                            Else

                                JobStartCountdownTimer.Interval = dTimeOfDay.TotalMilliseconds
                            End If

                    End Select

                Case "Weekly"


                    _lngInterval = constWeek
                    ' DayOfWeek runs from 0 (Sunday) to 6. With StartDate on a Monday (1) and
                    ' today a Wednesday (3), -2 becomes 5, so the first run is next Monday; if the
                    ' time has already passed, the wait is 4 days plus 1 day minus the elapsed
                    ' part.
                    Dim iDayNumberDiff As Integer = Me._dateStartDate.DayOfWeek - DateTime.Now.DayOfWeek
                    If iDayNumberDiff < 0 OrElse (iDayNumberDiff = 0 AndAlso dTimeOfDay.TotalMilliseconds < 0) Then
                        iDayNumberDiff += 7
                    End If
                    If dTimeOfDay.TotalMilliseconds < 0 Then 'Negative make it positive
                        JobStartCountdownTimer.Interval = (iDayNumberDiff - 1) * constDay + (constDay + dTimeOfDay.TotalMilliseconds)
                    Else
                        JobStartCountdownTimer.Interval = (iDayNumberDiff) * constDay + dTimeOfDay.TotalMilliseconds
                    End If

                Case "Monthly"
                    ' Example: StartDate on the 5th, today the 20th of a 30-day month, gives 30 -
                    ' 20 + 5 = 15 days until the 5th of next month.
                    Dim iDayNumberDiff As Integer = Me._dateStartDate.Day - DateTime.Now.Day
                    If iDayNumberDiff < 0 OrElse (iDayNumberDiff = 0 AndAlso dTimeOfDay.TotalMilliseconds < 0) Then
                        iDayNumberDiff = DateTime.DaysInMonth(Now.Year, DateTime.Now.Month) - DateTime.Now.Day + Me._dateStartDate.Day
                    End If

                    If dTimeOfDay.TotalMilliseconds < 0 Then 'Negative make it positive
                        JobStartCountdownTimer.Interval = (iDayNumberDiff - 1) * constDay + (constDay + dTimeOfDay.TotalMilliseconds)
                    Else
                        JobStartCountdownTimer.Interval = (iDayNumberDiff) * constDay + dTimeOfDay.TotalMilliseconds
                    End If
            End Select
            ' One-shot; after the first run its handler arms JobTimer at _lngInterval.
            JobStartCountdownTimer.AutoReset = False
            JobStartCountdownTimer.Enabled = True
            JobStartCountdownTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Returns the milliseconds until the next occurrence of the start time of day; for example,
    ''' start 08:00 at 10:00 gives 86,400,000 - 7,200,000 = 79,200,000.
    ''' </summary>
    Private Function GetCountdownInterval(Optional ByVal ExtraInterval As Integer = 0) As Long
        'The must/should not be called excluse for the First time
        Dim dTimeOfDay As TimeSpan 'Time of day eg: 12:00 am
        Dim dDateDiff As TimeSpan  'Date of day eg: 1/1/2012

        dTimeOfDay = Me._dateStartTime.TimeOfDay.Subtract(DateTime.Now.TimeOfDay)

        dDateDiff = Me._dateStartDate.Date - DateTime.Now.Date


        If dTimeOfDay.TotalMilliseconds < 0 Then 'Negative make it positive
            Return dTimeOfDay.TotalMilliseconds + constDay
        Else
            Return dTimeOfDay.TotalMilliseconds
        End If
    End Function

    ''' <summary>
    ''' Reads LastCheck into _dateLastCheckin, using the current time when the value is absent. The
    ''' string becomes a DateTime by implicit conversion.
    ''' </summary>
    Private Sub UpdateCheckinTime()
        Try
            _dateLastCheckin = Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & strOEM & "\" & _strJobName, "LastCheck", Now.ToString)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Opens the job's key for writing; OpenSubKey returns Nothing when the key does not exist.
    ''' </summary>
    Private Function GetKey(ByVal JobName As String) As Microsoft.Win32.RegistryKey
        Return My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, True)

    End Function

#End Region


    ''' <summary>
    ''' Records a launch in the job's registry key. The old JobRun is first copied to
    ''' JobRunPrevious, then JobRun receives the start time and JobPID the PID. With Retry above 0,
    ''' the retry count is stored in JobRun instead and no copy is made; if the copy fails nothing
    ''' is written, and later write errors are ignored.
    ''' </summary>
    Private Sub JobStatusUpadate(ByVal StartTime As System.DateTime, ByVal JobName As String, ByVal PID As Integer, Optional ByVal Retry As Integer = 0)
        'Do not know the timer value

        Dim strPreviousRun, strTimeStartJob As String

        'Log to the system registry when last the job started
        If Retry > 0 Then
            strTimeStartJob = Retry.ToString
        Else
            strTimeStartJob = StartTime.ToString 'String of start time
            'Watermark the last run of the app
            Try
                strPreviousRun = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobRun", "")
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobRunPrevious", strPreviousRun)
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobRun", strTimeStartJob)
            'Log to the system registry the PID of the job
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "JobPID", PID.ToString)
            UpdateBatchInfo(JobName)
        Catch ex As Exception
        End Try

    End Sub

End Class
