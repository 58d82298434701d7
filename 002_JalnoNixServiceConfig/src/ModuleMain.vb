Imports Microsoft.Win32

''' <summary>
''' States, shared values and registry helpers of the service manager. The job values are the ones
''' the service (JalnoNixService) reads under its own key.
''' </summary>
Module ModuleMain

    ''' <summary>
    ''' A job's RunState value, as the service reads it: 0 off, 1 run, 2 paused until reloaded.
    ''' </summary>
    Public Enum RunState
        Paused = 0
        Started = 1
        Restart = 2
    End Enum

    Public Enum ServiceStatus
        NotInstalled
        NotRunning
        Running
    End Enum

    ''' <summary>
    ''' The text shown in the Status column.
    ''' </summary>
    Public Enum JobStatus
        Unknown
        Missing
        Paused
        Scheduled
        Stopping
        Running
        Pending
    End Enum

    Public strOEM As String = "JalnoNix"
    ''' <summary>
    ''' The folder of JalnoNixService.exe, ending in a backslash. FormMain_Load sets it.
    ''' </summary>
    Public strPathInstall As String = String.Empty

    ''' <summary>
    ''' True when the URL answers a GET request.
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
    ''' Opens a job's key writable by job name; Nothing when the key does not exist.
    ''' </summary>
    Public Function GetKey(ByVal JobName As String) As RegistryKey
        Return My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, True)
    End Function

    ''' <summary>
    ''' Removes the job's Jobs value and its key. False when either is missing.
    ''' </summary>
    Public Function JobDelete(ByVal JobFilePath As String) As Boolean
        Dim JobName As String = IO.Path.GetFileNameWithoutExtension(JobFilePath)

        Try
            My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Jobs", True).DeleteValue(JobName)
            My.Computer.Registry.LocalMachine.DeleteSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\" & JobName, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
