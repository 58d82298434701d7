Imports System.Timers


''' <summary>
''' Polls for work on a one-shot timer and runs each job it receives in JalnoNix.exe on a background
''' worker. The timer stays off while a job runs, so only one job is in progress at a time, and the
''' worker's completion handler turns the timer back on.
''' </summary>
Public Class ServiceWebJob
    Private myTimer As Timers.Timer
    Private myWorker As System.ComponentModel.BackgroundWorker
    Private myWebJob As Simple.WebJob.WebJob
    ''' <summary>
    ''' Only the first GetJob failure is written to the event log. Nothing shown sets this back to
    ''' True, so later failures over the object's life go unlogged.
    ''' </summary>
    Private myFirstEx As Boolean = True

#Region " Public Functions/Subs "
    ''Class Constructor
    Public Sub New()

        myWebJob = New Simple.WebJob.WebJob()
        myWebJob.Url = GetWebServiceURL()

        myWorker = New System.ComponentModel.BackgroundWorker()
        AddHandler myWorker.DoWork, AddressOf myWorker_DoWork
        AddHandler myWorker.RunWorkerCompleted, AddressOf myWorker_RunWorkerCompleted

        ' GetPollingInterval returns seconds and is never below 5. For example, 5 gives 5000 ms
        ' and 30 gives 30000 ms.
        myTimer = New Timers.Timer(GetPollingInterval() * 1000) 'timer fires after this many milliseconds
        AddHandler myTimer.Elapsed, AddressOf myTimer_Elapsed
        ' The timer fires once per start, so a new tick cannot begin while the previous one is
        ' still being handled. Every path through myTimer_Elapsed or the worker must call TimerOn,
        ' or polling stops for good.
        myTimer.AutoReset = False
        myTimer.Enabled = True


    End Sub
    ''' <summary>
    ''' Asks the web job for work. When a non-empty job string comes back, it is handed to the
    ''' worker and the timer stays off until myWorker_RunWorkerCompleted restarts it. In every other
    ''' case the timer is restarted here.
    ''' </summary>
    Private Sub myTimer_Elapsed()
        Dim boolLaunch As Boolean = False
        TimerOff()

        If Not myWorker.IsBusy Then

            Dim strJobInfo As String = String.Empty

            Try


                strJobInfo = myWebJob.GetJob()
                If Not String.IsNullOrEmpty(strJobInfo) Then
                    boolLaunch = True
                    ' boolLaunch is set before this call. If RunWorkerAsync throws, the restart at
                    ' the end of this method is skipped, so the Catch block must restart the timer
                    ' itself.
                    myWorker.RunWorkerAsync(strJobInfo)
                End If

            Catch ex As Exception
                If myFirstEx Then
                    AddToAppLog("JalnoNix Web Service" & vbLf & ex.Message, "", EventLogEntryType.Error, False)
                    myFirstEx = False
                End If
                TimerOn()
            End Try

        End If


        ' This covers an empty job string and a busy worker. In both cases the web job is polled
        ' again after the next interval.
        If Not boolLaunch Then TimerOn()

    End Sub
    Public ReadOnly Property WebServiceURL() As String
        Get
            Return GetWebServiceURL()
        End Get
    End Property
    Public ReadOnly Property IsWebServiceRunning() As Boolean
        Get
            ' True only when an HTTP request to the registered URL returns a response without
            ' throwing.
            Return GetWebServiceStatus(WebServiceURL)
        End Get
    End Property

#End Region

#Region " Private Subs/Functions "

    Private Sub TimerOn()

        myTimer.Enabled = True
        myTimer.Start()

    End Sub
    Private Sub TimerOff()

        myTimer.Enabled = False
        myTimer.Stop()

    End Sub
    ''' <summary>
    ''' Runs on the worker thread. e.Argument is the job string returned by GetJob. Any exception,
    ''' including one from starting the process, is logged as a Warning together with the job string
    ''' and is not rethrown, so RunWorkerCompleted still fires and polling resumes.
    ''' </summary>
    Private Sub myWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Try


            Dim ExeProcess As System.Diagnostics.Process
            Dim startInfo As New System.Diagnostics.ProcessStartInfo
            startInfo.FileName = GetJalnoNixPath()

            'we will be getting /c:"Path To ctx File"  or "Path To ctx File" from the webjob service
            If IO.File.Exists(e.Argument.ToString) Then
                'this is a straight up path to the ctx file
                startInfo.Arguments = "/c:""" & e.Argument.ToString & """"
            Else
                'must be a special command
                startInfo.Arguments = e.Argument.ToString
            End If
            ' An existing file path is wrapped as /c:"path". Any other string is passed to
            ' JalnoNix.exe unchanged as its command line.
            ExeProcess = System.Diagnostics.Process.Start(startInfo)
            Using ExeProcess
            ExeProcess.WaitForInputIdle()
            'wait for the timeout specified by the registry value or default to 60 minutes
            'by default, WaitForExit() will wait infinitely.

            ExeProcess.WaitForExit(GetWaitForExit() * 60 * 1000)

            ' This branch is reached only on timeout. A responding process is asked to close its
            ' main window and is not waited on afterwards; a hung one is killed.
            If Not ExeProcess.HasExited Then
                'closing a job because of timeout
                If ExeProcess.Responding Then
                    'close normally
                    ExeProcess.CloseMainWindow()
                    Return
                Else
                    'kill because it isn't responding to "co-operating exit"
                    ExeProcess.Kill()
                    Return
                End If
            End If
            End Using

        Catch ex As Exception
            Dim strInnerMessage As String = String.Empty
            If ex.InnerException IsNot Nothing Then strInnerMessage = ex.InnerException.Message
            AddToAppLog("Error launching web service job" & vbLf & ex.Message & vbLf & strInnerMessage, e.Argument.ToString, EventLogEntryType.Warning, False)
        End Try

    End Sub
    Private Sub myWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Runs after every job, whether it succeeded or failed. The Enabled check avoids
        ' restarting a timer that is already running.
        If Not myTimer.Enabled Then TimerOn()
    End Sub
    ''' <summary>
    ''' Reads the interval as text and parses it. A missing value or a registry error leaves 5,
    ''' unparsable text gives 5, and anything under 5 is raised to 5. For example, "2" becomes 5 and
    ''' "30" stays 30.
    ''' </summary>
    Private Function GetPollingInterval() As Integer

        Dim intPollingInterval As Integer = 5 'default to 5 seconds


        Try

            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "PollingInterval", Nothing) IsNot Nothing Then
                If Not Int32.TryParse(CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "PollingInterval", Nothing), String), intPollingInterval) Then
                    intPollingInterval = 5
                ElseIf intPollingInterval < 5 Then
                    intPollingInterval = 5
                End If
            End If


        Catch ex As Exception
            Return intPollingInterval
        End Try

        Return intPollingInterval

    End Function
    Private Sub WriteWebServiceLog(ByVal Message As String)

        ' The short-date format depends on the current culture. Slashes are replaced because they
        ' cannot appear in a file name, which gives one log file per day.
        Dim LogFileName As String = "WebService_Log_" & DateTime.Now.ToString("d").Replace("/", "-") & ".txt"
        Dim sw As IO.StreamWriter = Nothing
        Try
            ' The True argument opens the file in append mode. Any failure to open or write is
            ' swallowed, and the Finally block still flushes and releases the file.
            sw = New IO.StreamWriter(IO.Path.Combine(GetAppDataPath(), "Simple Software\JalnoNix\" & LogFileName), True)
            sw.WriteLine(DateTime.Now.ToString & " -- " & Message)

        Catch ex As Exception
        Finally
            If Not sw Is Nothing Then
                sw.Flush()
                sw.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
