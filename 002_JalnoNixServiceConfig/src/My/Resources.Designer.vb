Namespace My.Resources

    ''' <summary>
    ''' The button and combo images of the forms, read from My\Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("JalnoNixServiceConfig.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Private Function GetBitmap(ByVal name As String) As Global.System.Drawing.Bitmap
            Return CType(ResourceManager.GetObject(name), Global.System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property accept() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("accept")
            End Get
        End Property

        Friend ReadOnly Property cog() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("cog")
            End Get
        End Property

        Friend ReadOnly Property control_play_blue() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("control_play_blue")
            End Get
        End Property

        Friend ReadOnly Property control_stop_blue() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("control_stop_blue")
            End Get
        End Property

        Friend ReadOnly Property delete() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("delete")
            End Get
        End Property

        Friend ReadOnly Property drive_add() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("drive_add")
            End Get
        End Property

        Friend ReadOnly Property drive_delete() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("drive_delete")
            End Get
        End Property

        Friend ReadOnly Property drive_web() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("drive_web")
            End Get
        End Property

        Friend ReadOnly Property email() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("email")
            End Get
        End Property

        Friend ReadOnly Property shield() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("shield")
            End Get
        End Property

        Friend ReadOnly Property user() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("user")
            End Get
        End Property

    End Module
End Namespace
