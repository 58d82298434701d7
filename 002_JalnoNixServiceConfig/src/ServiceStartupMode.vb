' Dialog that lets the user confirm or cancel: each button sets DialogResult before closing, so
' code that showed the form can read which one was pressed.
Imports System.IO

Public Class ServiceStartupMode
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub ServiceStartupMode_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The path is resolved against the process working directory, not the executable's folder,
        ' and when no file is found there the form keeps its existing icon.
        If File.Exists(Path.Combine(Environment.CurrentDirectory, "logo.ico")) Then
            Icon = New Icon(Path.Combine(Environment.CurrentDirectory, "logo.ico"))
        End If
    End Sub
End Class
