Imports Microsoft.Win32

''' <summary>
''' Shared state and registry helpers for both the installer and the service. Every setting is read
''' from the JalnoNixService service key or from per-OEM keys under HKCU.
''' </summary>
Module SiModule
    Public myWebJob As ServiceWebJob


#Region " Variables For Installer and Service "

    ''' <summary>
    ''' These fields are read once, when the module is first used. Registry changes made after that
    ''' are not seen.
    ''' </summary>
    Public strOEM As String = GetOEM()
    ''' <summary>
    ''' The trailing backslash lets GetJalnoNixPath append the exe name directly.
    ''' </summary>
    Public strPathInstall As String = My.Application.Info.DirectoryPath & "\"
    Public strServiceAccount As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\JalnoNixService", "ServiceAccount", "").ToString
    Public strServiceStartMode As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\JalnoNixService", "ServiceStartMode", "").ToString
    Public strCulture As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\JalnoNixService", "Culture", "").ToString
#End Region

#Region " Variables For Service Only "

    Public myJobsCollection As New ObjectModel.Collection(Of ServiceJob)
    Public boolFirstJobCheck As Boolean = True
    ''' <summary>
    ''' SendMail sends nothing while this is False.
    ''' </summary>
    Public boolEmailEnabled As Boolean = False
    ''' <summary>
    ''' JobCheck uses this to decide whether an empty job list should stop the service.
    ''' </summary>
    Public strWebServiceURL As String = GetWebServiceURL()

#End Region

#Region " Functions/Subs Shared by Service and Installer "

    ''' <summary>
    ''' An empty or malformed URL makes WebRequest.Create throw outside the Try, so the exception
    ''' reaches the caller. Any failure inside the Try, including an HTTP error status, returns
    ''' False.
    ''' </summary>
    Public Function GetWebServiceStatus(ByVal ServiceURL As String) As Boolean
        Dim running As Boolean = False
        Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(ServiceURL), Net.HttpWebRequest)
        Dim response As Net.HttpWebResponse
        Try
            response = CType(request.GetResponse(), Net.HttpWebResponse)
            response.Close()
            running = True
        Catch ex As Exception
            Return False
        End Try
        Return running
    End Function
    ''' <summary>
    ''' GetValue returns String.Empty both when the value is absent and when the key is missing, so
    ''' callers see an empty string when no URL is set, never Nothing.
    ''' </summary>
    Public Function GetWebServiceURL() As String
        Dim strValue As String = String.Empty
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WebService", String.Empty) IsNot Nothing Then
            strValue = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WebService", String.Empty), String)
        End If
        Return strValue
    End Function
    Public Function GetAppDataPath() As String
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    End Function
    Public Function GetJalnoNixPath() As String
        Return strPathInstall & "JalnoNix.exe"
    End Function
    Public Sub JobCheckTimerElapsed()
        JobCheck("JalnoNixService")
    End Sub
    ''' <summary>
    ''' Only the exact, case-sensitive string "True" enables email. When the Email key does not
    ''' exist, control falls off the end of the function and it returns the default, False.
    ''' </summary>
    Public Function IsEmailEnabled() As Boolean
        Dim EnabledValue As String

        Try

            If My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Email", True) IsNot Nothing Then
                EnabledValue = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\Email", "Enabled", ""), String)

                Select Case EnabledValue
                    Case "True"
                        Return True
                    Case Else
                        Return False
                End Select
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Only processes named JalnoNix are checked. A PID of 0, or no JalnoNix processes at all,
    ''' returns False.
    ''' </summary>
    Public Function ProcessIsRunning(ByVal PID As Integer) As Boolean

        Dim JalnoNixProcesses() As Process = Process.GetProcessesByName("JalnoNix")

        If Not (JalnoNixProcesses.Length = 0 Or PID = 0) Then
            For i As Integer = 0 To JalnoNixProcesses.Length - 1

                If JalnoNixProcesses(i).Id = PID Then
                    Return True
                End If

            Next
        End If

        Return False

    End Function
    ''' <summary>
    ''' GetProcessById and Kill throw to the caller when the process is gone or cannot be stopped.
    ''' The function returns True only when both calls succeed.
    ''' </summary>
    Public Function KillProcess(ByVal PID As Integer) As Boolean

        Dim ProcessToKill As Process = Process.GetProcessById(PID)
        ProcessToKill.Kill()

        Return True

    End Function
    ''' <summary>
    ''' Returns True when email is disabled or the send succeeds, and False only when creating or
    ''' sending the mail throws. The Finally block disposes the mail even when Send fails.
    ''' </summary>
    Public Function SendMail(ByVal strLog As String) As Boolean

        Dim success As Boolean = True
        Try
            If boolEmailEnabled Then
                Dim myServiceEmail As New ServiceEmail
                Try
                    myServiceEmail.Body = strLog
                    myServiceEmail.Send()
                Finally
                    myServiceEmail.Dispose()
                End Try
            End If

        Catch ex As Exception
            success = False
        End Try

        Return success

    End Function
    ''' <summary>
    ''' Builds the entry text, followed by a blank line and a "Job/File:" line when a path is given.
    ''' It writes that text to the Application event log under the source strOEM &amp; " Service"
    ''' and optionally mails the same text. A log or mail failure makes it return False instead of
    ''' throwing.
    ''' </summary>
    Public Function AddToAppLog(ByVal strLogText As String, ByVal strJobPath As String, ByVal EntryType As EventLogEntryType, ByVal SendLogMail As Boolean) As Boolean

        Dim success As Boolean = True
        Dim log As EventLog = Nothing
        Try

            Dim strLogEntry As String = strLogText & vbCrLf

            If Not String.IsNullOrEmpty(strJobPath) Then
                strLogEntry += vbCrLf & "Job/File: " & strJobPath
            End If

            log = New EventLog("Application")
            log.Source = strOEM & " Service"
            log.WriteEntry(strLogEntry, EntryType)
            log.Close()

            If SendLogMail Then
                success = SendMail(strLogEntry)
            End If


        Catch ex As Exception
            ' The log is closed here because an exception may have skipped the Close call above.
            If log IsNot Nothing Then log.Close()
            success = False
        End Try

        Return success

    End Function
    ''' <summary>
    ''' Stores the flag under HKCU as the text "True" or "False", in a subkey per job below the OEM
    ''' key. CreateSubKey opens the key if it already exists.
    ''' </summary>
    Public Sub EnableDisableJob(ByVal JobName As String, ByVal JobEnabled As Boolean)

        ' Create or open the version-independent Wizard registry key
        Dim keyWizard As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\" & strOEM)
        ' Create or open the version-independent Options registry key
        Dim keyOptions As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\" & strOEM & "\" & JobName)

        keyOptions.SetValue("JobEnabled", JobEnabled.ToString)
        keyOptions.Close() ' saved at once: the service may stop right after
        keyWizard.Close()

    End Sub
    ''' <summary>
    ''' Each value under the Jobs key maps a job name to a job file path. A missing file is logged
    ''' and mailed but does not stop the check. An empty list stops the service only when no web
    ''' service URL is registered. A missing Jobs key makes this do nothing.
    ''' </summary>
    Public Sub JobCheck(ByVal ServiceName As String)

        Dim JobList As New ArrayList

        Dim keySI As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True)
        If keySI IsNot Nothing Then

            Try
                'Load all Jobs
                Dim JobName As String

                For Each JobName In keySI.GetValueNames()
                    JobList.Add(keySI.GetValue(JobName))
                Next

                'Check Is Any Job Files Missing
                If JobList.Count <> 0 Then

                    For i As Integer = 0 To JobList.Count - 1

                        If Not My.Computer.FileSystem.FileExists(JobList.Item(i).ToString) Then
                            AddToAppLog("Job File Is Missing (JobCheck)", JobList.Item(i).ToString(), EventLogEntryType.Error, True)
                        End If

                    Next

                Else    'There Are No Job Files To Run

                    If String.IsNullOrEmpty(strWebServiceURL) Then
                        'NO web service, do the original!
                        AddToAppLog("There Are No Job Files To Run! Service is stopping.", String.Empty, EventLogEntryType.Error, True)
                        ' ServiceStop logs and mails its own failures, so nothing more is needed
                        ' here.
                        ServiceStop(ServiceName)
                    Else
                        'just return from "job check", a web service is registered and it will be doing job checks
                        Return
                    End If
                End If

            Catch ex As Exception
                AddToAppLog("Error in Job Check: " & ex.Message, String.Empty, EventLogEntryType.Error, True)
            Finally
                ' This runs on the early Return and on exceptions too, so the Jobs key is always
                ' closed.
                keySI.Close()
            End Try

        End If

    End Sub
    Public Sub ServiceStop(ByVal ServiceName As String)

        'Stop the indexing service. Do not hide the exception that might occur if there is a problem.
        'Instead we want to see any exceptions that might be produced.
        Try

            Dim sc As New System.ServiceProcess.ServiceController(ServiceName)
            sc.Stop()

        Catch ex As Exception
            AddToAppLog("Failed Stopping Service: " & ex.Message, ServiceName, EventLogEntryType.Error, True)
        End Try

    End Sub
    ''' <summary>
    ''' The job name is the file name without its extension, so "Nightly.ctx" removes the Jobs value
    ''' "Nightly" and the subkey "Nightly". The Jobs value is deleted first. If the subkey is then
    ''' missing, DeleteSubKey throws and the function returns False even though the value is already
    ''' gone.
    ''' </summary>
    Public Function JobDelete(ByVal ServiceName As String, ByVal JobFilePath As String) As Boolean

        Dim JobName As String = IO.Path.GetFileNameWithoutExtension(JobFilePath)

        Try

            My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True).DeleteValue(JobName)
            My.Computer.Registry.LocalMachine.DeleteSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, True)
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns job names, not paths, and only for jobs whose file exists. Each missing file is
    ''' logged and mailed. A missing Jobs key yields an empty list.
    ''' </summary>
    Public Function GetJobs(ByVal ServiceName As String) As ArrayList

        Dim JobList As New ArrayList


        Dim keySI As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True)
        If keySI IsNot Nothing Then

            'Load all Jobs
            Dim JobName As String
            For Each JobName In keySI.GetValueNames()
                If System.IO.File.Exists(CType(keySI.GetValue(JobName), String)) Then
                    JobList.Add(JobName)
                Else
                    AddToAppLog("Job File Is Missing (GetJobs)", CType(keySI.GetValue(JobName), String), EventLogEntryType.Error, True)
                End If
            Next
            keySI.Close()

        End If

        Return JobList

    End Function
    ''' <summary>
    ''' Copies LastBatch and ResumeStep from the user's HKCU job key into the service's HKLM job
    ''' key. The defaults are "" and "0" when a value is absent. The Finally block is empty, so
    ''' registry errors reach the caller.
    ''' </summary>
    Public Sub UpdateBatchInfo(ByVal JobName As String)

        Try

            ' Set HKCU so that users can see the last batch (HKLM is running as service so this info is more appropriately stored there)
            Dim strLastBatch As String = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & strOEM & "\" & JobName, "LastBatch", ""), String)
            Dim strResumeStep As String = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & strOEM & "\" & JobName, "ResumeStep", "0"), String)

            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "LastBatch", strLastBatch)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, "ResumeStep", strResumeStep)

        Finally

        End Try

    End Sub
    ''' <summary>
    ''' The result names the event log source and the HKCU settings path. It falls back to
    ''' "JalnoNix" when no OEMIndexName is registered.
    ''' </summary>
    Public Function GetOEM() As String

        Dim strOEM As String = "JalnoNix"

        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\Registration", "OEMIndexName", Nothing) IsNot Nothing Then
            strOEM = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\Registration", "OEMIndexName", Nothing).ToString()
        End If

        Return strOEM

    End Function
    ''' <summary>
    ''' Returns minutes. The default is 60, unparsable text also gives 60, and anything below 1
    ''' becomes 1. For example, "0" gives 1 minute, which is 60,000 ms in the worker.
    ''' </summary>
    Public Function GetWaitForExit() As Integer

        Dim intWaitMinutes As Integer = 60 'default to 60 minutes


        Try

            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WaitForExitMinutes", Nothing) IsNot Nothing Then
                If Not Int32.TryParse(CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService", "WaitForExitMinutes", Nothing), String), intWaitMinutes) Then
                    intWaitMinutes = 60
                ElseIf intWaitMinutes < 1 Then
                    intWaitMinutes = 1
                End If
            End If


        Catch ex As Exception
            Return intWaitMinutes
        End Try

        Return intWaitMinutes

    End Function

    ' this method converts an input string to a DateTime object, with the current culture (usually en-US) unless it
    ' is otherwise specified by the regsitry value.  Note that string formats of date/time are always in US formats in 
    ' the XML and SQL engines and we must adhear to that DB convention no matter what the culture
    Public Function ParseDate(ByVal dateInput As String) As Date
        Dim returnDateValue As DateTime

        Try
            returnDateValue = DateTime.Parse(dateInput, System.Globalization.CultureInfo.GetCultureInfo(strCulture))
        Catch ex As Exception
            AddToAppLog("Date conversion error: " & dateInput, "", EventLogEntryType.Error, False)
            ' CDate parses with the current culture. If that also fails, the exception reaches the
            ' caller after the error has already been logged.
            Return CDate(dateInput) 'call standard CDate which will throw the runtime exception(keeps code flow the same)
        End Try

        Return returnDateValue

    End Function
#End Region

End Module
