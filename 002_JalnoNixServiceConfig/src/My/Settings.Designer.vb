Namespace My

    ''' <summary>
    ''' The window size, position and list column widths that FormMain restores on load and saves on
    ''' close. 0 keeps the designer's value.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)
        Private Shared addedHandler As Boolean

        ' SaveMySettingsOnExit: the settings are saved when the application shuts down.
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                If Not addedHandler Then
                    addedHandler = True
                    AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Width() As Integer
            Get
                Return CType(Me("Width"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Height() As Integer
            Get
                Return CType(Me("Height"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Height") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property StatusWidth() As Integer
            Get
                Return CType(Me("StatusWidth"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("StatusWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property FilePathWidth() As Integer
            Get
                Return CType(Me("FilePathWidth"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FilePathWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property StepWidth() As Integer
            Get
                Return CType(Me("StepWidth"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("StepWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property BatchWidth() As Integer
            Get
                Return CType(Me("BatchWidth"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("BatchWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastRunWidth() As Integer
            Get
                Return CType(Me("LastRunWidth"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("LastRunWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property PIDWidth() As Integer
            Get
                Return CType(Me("PIDWidth"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("PIDWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Left() As Integer
            Get
                Return CType(Me("Left"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Left") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Top() As Integer
            Get
                Return CType(Me("Top"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Top") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.JalnoNixServiceConfig.My.MySettings
            Get
                Return Global.JalnoNixServiceConfig.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
