Option Explicit On
Option Strict On

Imports System.Collections
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SiService
	Inherits System.ServiceProcess.ServiceBase

	'UserService overrides dispose to clean up the component list.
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

	' The main entry point for the process
	<MTAThread()> _
	<System.Diagnostics.DebuggerNonUserCode()> _
	Shared Sub Main()
		Dim ServicesToRun() As System.ServiceProcess.ServiceBase

		' More than one NT Service may run within the same process. To add
		' another service to this process, change the following line to
		' create a second service object. For example,
		'
		'   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
		'
		ServicesToRun = New System.ServiceProcess.ServiceBase() {New SiService}

		System.ServiceProcess.ServiceBase.Run(ServicesToRun)
	End Sub

	'Required by the Component Designer
	Private components As System.ComponentModel.IContainer

	' NOTE: The following procedure is required by the Component Designer
	' It can be modified using the Component Designer.
	' Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
		Me.ServiceName = Me.GetOEM() & " Service"
	End Sub

	Private Function GetOEM() As String
		Dim Name As String = "JalnoNix"
		' With no OEMIndexName value, the service is named "JalnoNix Service".
		If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\Registration", "OEMIndexName", Nothing) IsNot Nothing Then
			Name = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalnoNix\Registration", "OEMIndexName", Nothing).ToString
		End If
		Return Name
	End Function

	Protected Overrides Sub OnStart(ByVal args() As String)
		' The first check runs here at once; the timer's first check comes 30 seconds later.
		JobCheck("JalnoNixService")
		boolFirstJobCheck = False
		'Lets intialize the web service if URL is set
		If Not String.IsNullOrEmpty(strWebServiceURL) Then
			myWebJob = New ServiceWebJob
		End If
		'Lets set the pause between jobchecks
		'Time elapsed before job check (in milliseconds)
		Dim JobTimer As New System.Timers.Timer
		AddHandler JobTimer.Elapsed, Sub() JobCheckTimerElapsed()
		'Check every 30 seconds
		JobTimer.Interval = 30000
		' AutoReset keeps the timer firing every 30 seconds, not just once.
		JobTimer.AutoReset = True
		' Start the timer
		JobTimer.Start()

		'get the different jobs
		Dim JobArray As New ArrayList
		JobArray = GetJobs("JalnoNixService")
		Dim newJob As ServiceJob

		'Run the indexing processes for each DB
		If Not String.IsNullOrEmpty(strCulture) Then
			Try
				Dim ci As New System.Globalization.CultureInfo(strCulture)
				' The invariant culture has an empty Name, so it falls back to en-US like an
				' unset culture.
				If ci.Name.Length > 0 Then
					' Stores the normalized name, so "EN-us" becomes "en-US".
					strCulture = ci.Name
				Else
					strCulture = "en-US"
				End If
			Catch
			End Try
		Else
			strCulture = "en-US"
		End If
		For j As Integer = 0 To JobArray.Count - 1
			newJob = New ServiceJob(JobArray.Item(j).ToString, j)
			myJobsCollection.Add(newJob)
			' Workers start one second apart, so five jobs delay OnStart by about five
			' seconds.
			System.Threading.Thread.Sleep(1000)
		Next

	End Sub

	Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
		If command = 200 Then
		End If
	End Sub

	Protected Overrides Sub OnStop()
		' Shutdown any running processes and change the jobs to status 0
		For Each item As ServiceJob In myJobsCollection
			item.StopServerProcess()
		Next
	End Sub


	Protected Overrides Sub OnShutdown()
		MyBase.OnShutdown()
		' Windows calls OnShutdown, not OnStop, at system shutdown, so the workers are stopped
		' here.
		OnStop()
		Dim intWaits As Integer = 0
		Dim WaitPeriod As Integer = 5000
		For Each item As ServiceJob In myJobsCollection
			'wait while the processes stop
			While ProcessIsRunning(item.ProcessID) And intWaits < 30
				System.Threading.Thread.Sleep(WaitPeriod)
				intWaits += 1
			End While
			Me.RequestAdditionalTime(WaitPeriod)
		Next
	End Sub

End Class
