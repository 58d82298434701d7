' Dialog whose OK and Cancel buttons record the user's choice in DialogResult and then close the
' form, so the caller reads that choice afterwards.
Imports System.IO

Public Class UsernamePassword
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub UsernamePassword_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When logo.ico is missing from the current working directory, the icon load is skipped
        ' and the form's existing icon stays.
        If File.Exists(Path.Combine(Environment.CurrentDirectory, "logo.ico")) Then
            Icon = New Icon(Path.Combine(Environment.CurrentDirectory, "logo.ico"))
        End If
    End Sub
End Class
