' Dialog for entering a web service address and a polling interval. The two properties and the
' control change handlers keep the private fields and the on-screen controls in step both ways, so
' a caller can preset values before showing the form and read them back after it closes. On OK, a
' blank address means removal; any other address is first checked through
' ModuleMain.GetWebServiceStatus.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.IO.Path

Public Class WebServiceUrl
    Private _url As String = String.Empty
    ''' <summary>
    ''' Default interval, kept until a caller or the control sets another value.
    ''' </summary>
    Private _polling As Integer = 5

    Public Property URL()
        Get
            Return _url
        End Get
        Set(ByVal value)
            ' Writing the text box can raise TextChanged, which stores the trimmed text back, so "
            ' a " ends as "a".
            _url = value
            serviceUrl.Text = _url
        End Set
    End Property
    Public Property PollingInterval()
        Get
            Return _polling
        End Get
        Set(ByVal value)
            _polling = value
            servicePollingInterval.Value = _polling
        End Set
    End Property

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim removeService As Boolean = False

        ' Whitespace-only input counts as empty, so it selects removal instead of a status check.
        If serviceUrl.Text.Trim.Length = 0 Then
            removeService = True
        End If

        ' AndAlso skips the status check when removing, so no request is made for an empty
        ' address.
        If Not removeService AndAlso Not ModuleMain.GetWebServiceStatus(serviceUrl.Text.Trim()) Then

            MessageBox.Show("Web service at " & URL & " is unavailable" _
                              , Me.Text _
                              , MessageBoxButtons.OK _
                              , MessageBoxIcon.Error _
                              )

        Else
            If removeService Then
                MessageBox.Show("Web service removed" _
                              , Me.Text _
                              , MessageBoxButtons.OK _
                              , MessageBoxIcon.Information _
                              )
            Else
                MessageBox.Show("Web service installed" _
                              , Me.Text _
                              , MessageBoxButtons.OK _
                              , MessageBoxIcon.Information _
                              )
            End If
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        ' Callers read this trimmed value after the dialog closes.
        _url = serviceUrl.Text.Trim()
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub servicePollingInterval_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles servicePollingInterval.ValueChanged
        _polling = Convert.ToInt32(servicePollingInterval.Value)
    End Sub

    Private Sub serviceUrl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles serviceUrl.TextChanged
        _url = serviceUrl.Text.Trim()
    End Sub

    Private Sub WebServiceUrl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without the file the form keeps its default icon.
        If File.Exists(Combine(Environment.CurrentDirectory, "logo.ico")) Then
            Me.Icon = New Icon(Combine(Environment.CurrentDirectory, "logo.ico"))
        End If
    End Sub
End Class
