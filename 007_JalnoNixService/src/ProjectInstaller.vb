Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' Run by installutil: installs the service as JalnoNixService with the account ("System" or
''' "User") and start mode ("Manual" or "Automatic") that the service manager wrote.
''' </summary>
<RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        Dim myProcessInstaller As New ServiceProcessInstaller
        Dim myServiceInstaller As New ServiceInstaller

        If strServiceAccount = "User" Then
            myProcessInstaller.Account = ServiceAccount.User
        Else
            myProcessInstaller.Account = ServiceAccount.LocalSystem
        End If
        If strServiceStartMode = "Manual" Then
            myServiceInstaller.StartType = ServiceStartMode.Manual
        Else
            myServiceInstaller.StartType = ServiceStartMode.Automatic
        End If
        myServiceInstaller.ServiceName = "JalnoNixService"
        myServiceInstaller.DisplayName = strOEM & " Service"

        Installers.AddRange(New Installer() {myProcessInstaller, myServiceInstaller})
    End Sub

End Class
