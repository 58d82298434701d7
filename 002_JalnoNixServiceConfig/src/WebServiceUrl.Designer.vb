<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WebServiceUrl
    Inherits System.Windows.Forms.Form

    'Форма переопределяет метод Dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не создавайте ее изменение в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WebServiceUrl))
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.labelURL = New System.Windows.Forms.Label
        Me.serviceUrl = New System.Windows.Forms.TextBox
        Me.labelPolling = New System.Windows.Forms.Label
        Me.servicePollingInterval = New System.Windows.Forms.NumericUpDown
        CType(Me.servicePollingInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.cmdOk.Location = New System.Drawing.Point(240, 62)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(75, 23)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Text = "&OK"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(321, 62)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'labelURL
        '
        Me.labelURL.AutoSize = True
        Me.labelURL.Location = New System.Drawing.Point(12, 9)
        Me.labelURL.Name = "labelURL"
        Me.labelURL.Size = New System.Drawing.Size(29, 13)
        Me.labelURL.TabIndex = 2
        Me.labelURL.Text = "URL"
        '
        'serviceUrl
        '
        Me.serviceUrl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.serviceUrl.Location = New System.Drawing.Point(12, 25)
        Me.serviceUrl.Name = "serviceUrl"
        Me.serviceUrl.Size = New System.Drawing.Size(383, 20)
        Me.serviceUrl.TabIndex = 3
        '
        'labelPolling
        '
        Me.labelPolling.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labelPolling.AutoSize = True
        Me.labelPolling.Location = New System.Drawing.Point(92, 67)
        Me.labelPolling.Name = "labelPolling"
        Me.labelPolling.Size = New System.Drawing.Size(129, 13)
        Me.labelPolling.TabIndex = 4
        Me.labelPolling.Text = "Polling interval in seconds"
        '
        'servicePollingInterval
        '
        Me.servicePollingInterval.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.servicePollingInterval.Location = New System.Drawing.Point(12, 65)
        Me.servicePollingInterval.Maximum = New Decimal(New Integer() {604800, 0, 0, 0})
        Me.servicePollingInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.servicePollingInterval.Name = "servicePollingInterval"
        Me.servicePollingInterval.Size = New System.Drawing.Size(74, 20)
        Me.servicePollingInterval.TabIndex = 5
        Me.servicePollingInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.servicePollingInterval.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'WebServiceUrl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(407, 97)
        Me.Controls.Add(Me.servicePollingInterval)
        Me.Controls.Add(Me.labelPolling)
        Me.Controls.Add(Me.serviceUrl)
        Me.Controls.Add(Me.labelURL)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1000, 135)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(415, 135)
        Me.Name = "WebServiceUrl"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Web Service"
        CType(Me.servicePollingInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents labelURL As System.Windows.Forms.Label
    Friend WithEvents serviceUrl As System.Windows.Forms.TextBox
    Friend WithEvents labelPolling As System.Windows.Forms.Label
    Friend WithEvents servicePollingInterval As System.Windows.Forms.NumericUpDown
End Class
