Imports Microsoft.Win32

''' <summary>
''' Settings of the e-mail the service sends with its error messages, kept under the service's
''' Email key. The service reads the password as base64 of its UTF-8 text.
''' </summary>
Public Class FormEmail
    Private Const EmailKey As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalnoNixService\Email"

    Private Function GetEmailValue(ByVal Name As String) As String
        Return Convert.ToString(Registry.GetValue(EmailKey, Name, String.Empty))
    End Function

    ''' <summary>
    ''' The saved password is not shown: the box stays empty and an empty box keeps it.
    ''' </summary>
    Private Sub FormEmail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cbEnabled.Checked = (GetEmailValue("Enabled") = "True")
        txtServer.Text = GetEmailValue("Server")
        txtPort.Text = GetEmailValue("Port")
        cbUseSSL.Checked = (GetEmailValue("UseSSL") = "True")
        txtUserName.Text = GetEmailValue("UserName")
        txtPassword.Text = String.Empty
        txtFrom.Text = GetEmailValue("From")
        txtTo.Text = GetEmailValue("To")
        txtSubject.Text = GetEmailValue("Subject")
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Try
            Registry.SetValue(EmailKey, "Enabled", cbEnabled.Checked.ToString)
            Registry.SetValue(EmailKey, "Server", txtServer.Text.Trim)
            Registry.SetValue(EmailKey, "Port", txtPort.Text.Trim)
            Registry.SetValue(EmailKey, "UseSSL", cbUseSSL.Checked.ToString)
            Registry.SetValue(EmailKey, "UserName", txtUserName.Text.Trim)
            If txtPassword.Text.Length > 0 Then
                Registry.SetValue(EmailKey, "Password", Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(txtPassword.Text)))
            End If
            Registry.SetValue(EmailKey, "From", txtFrom.Text.Trim)
            Registry.SetValue(EmailKey, "To", txtTo.Text.Trim)
            Registry.SetValue(EmailKey, "Subject", txtSubject.Text)
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch exp As Exception
            MessageBox.Show("Error setting e-mail values", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
