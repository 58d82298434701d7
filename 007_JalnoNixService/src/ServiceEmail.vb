' Loads SMTP settings for a Windows service from its Email registry key and sends one plain-text
' message with them. The constructor reads every value once as a string. The properties expose
' those values, turning the text "True" into Booleans and decoding the stored password from base64
' on each read. A caller sets Subject and Body, then calls Send, which reports success or failure
' as a Boolean. Dispose closes the registry key.
Imports System
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports Simple.YouTubeResponse
Imports Simple.YouTubeRequest
Imports Simple.WebJob

Public Class ServiceEmail
    Implements IDisposable
    ''' <summary>
    ''' Opened writable in the constructor and kept open until Dispose closes it.
    ''' </summary>
    Private MyEmailKey As Microsoft.Win32.RegistryKey
    Private _RegKey As Microsoft.Win32.RegistryKey
    Private _RegServer As String = String.Empty
    Private _RegPort As String = String.Empty
    Private _RegUseSSL As String = String.Empty
    Private _RegUserName As String = String.Empty
    Private _RegPassword As String = String.Empty
    Private _RegFrom As String = String.Empty
    Private _RegTo As String = String.Empty
    Private _RegSubject As String = String.Empty
    Private _RegEnabled As String = String.Empty
    Private _RegBody As String = String.Empty
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Sub New()
        ' OpenSubKey returns Nothing when the key is absent. In that case every setting stays
        ' empty and Enabled is forced to "False".
        MyEmailKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\JalnoNixService\Email", True)
        If MyEmailKey IsNot Nothing Then
            ' A missing Enabled value defaults to "False", so mail stays off unless the registry
            ' turns it on.
            _RegEnabled = MyEmailKey.GetValue("Enabled", "False")
            _RegFrom = MyEmailKey.GetValue("From", "")
            _RegPassword = MyEmailKey.GetValue("Password", "")
            _RegPort = MyEmailKey.GetValue("Port", "")
            _RegServer = MyEmailKey.GetValue("Server", "")
            _RegSubject = MyEmailKey.GetValue("Subject", "")
            _RegTo = MyEmailKey.GetValue("To", "")
            _RegUserName = MyEmailKey.GetValue("UserName", "")
            _RegUseSSL = MyEmailKey.GetValue("UseSSL", "")
        Else
            _RegEnabled = "False"
        End If
    End Sub

    ReadOnly Property Server() As String
        Get
            Return _RegServer
        End Get
    End Property

    ReadOnly Property Port() As String
        Get
            Return _RegPort
        End Get
    End Property

    ReadOnly Property UseSSL() As Boolean
        Get
            ' Any stored text other than "True", including an empty value, gives False.
            If _RegUseSSL = "True" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property UserName() As String
        Get
            Return _RegUserName
        End Get
    End Property

    ReadOnly Property Password() As String
        Get
            ' The password is decoded on every read. Text that is not valid base64 makes
            ' Convert.FromBase64String throw.
            Return base64Decode(_RegPassword)
        End Get
    End Property

    ReadOnly Property From() As String
        Get
            Return _RegFrom
        End Get
    End Property

    ReadOnly Property SendTo() As String
        Get
            Return _RegTo
        End Get
    End Property

    Property Subject() As String
        Get
            Return _RegSubject
        End Get
        Set(ByVal value As String)
            _RegSubject = value
        End Set
    End Property

    ReadOnly Property Enabled() As Boolean
        Get
            If _RegEnabled = "True" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Property Body() As String
        Get
            Return _RegBody
        End Get
        Set(ByVal value As String)
            _RegBody = value
        End Set
    End Property

    Public Function Send() As Boolean
        Try
            Using Message As New System.Net.Mail.MailMessage
            Message.From = New System.Net.Mail.MailAddress(Me.From)
            ' An empty or malformed address throws here, and Send then returns False.
            Message.To.Add(Me.SendTo)
            Message.Subject = Me.Subject
            Message.Body = Me.Body
            ' Port is a string passed where an Integer is expected. An empty or non-numeric port
            ' fails that conversion and is caught below.
            Using MailSend As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient(Me.Server, Me.Port)
            MailSend.EnableSsl = Me.UseSSL
            ' Or does not short-circuit, so the password is decoded even when a user name is
            ' present. Credentials are set only if either value is non-empty.
            If (Me.UserName.Length > 0 Or Me.Password.Length > 0) Then
                MailSend.Credentials = New System.Net.NetworkCredential(Me.UserName, Me.Password)
            End If
            ' When disabled, no mail is sent, yet Send still returns True if building the message
            ' raised nothing.
            If (Me.Enabled) Then
                MailSend.Send(Message)
            End If
            End Using
            End Using
            Return True
        Catch ex As Exception
            ' Every exception is swallowed, so the caller learns only that sending failed, not
            ' why.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Convert from a base64 to a string.
    ''' </summary>
    ''' <returns>String that is readable, not encrypted.</returns>
    Private Function base64Decode(ByVal Password As String) As String
        Dim encoder As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        Dim utf8Decode As System.Text.Decoder = encoder.GetDecoder()

        Dim todecode_byte As Byte() = Convert.FromBase64String(Password)
        ' The exact character count sizes the array. For example, an empty password gives zero
        ' bytes, charCount 0, an empty array and an empty string.
        Dim charCount As Integer = utf8Decode.GetCharCount(todecode_byte, 0, todecode_byte.Length)
        Dim decoded_char(charCount - 1) As Char
        utf8Decode.GetChars(todecode_byte, 0, todecode_byte.Length, decoded_char, 0)
        Dim text As New [String](decoded_char)
        Return text
    End Function

    ''' <summary>
    ''' The key is closed only on the disposing path. The flag makes any later call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Only allow to be called once.
            If disposing AndAlso MyEmailKey IsNot Nothing Then
                MyEmailKey.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Prevents a finalizer from running again after explicit disposal.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
