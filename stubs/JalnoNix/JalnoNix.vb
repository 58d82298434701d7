' Stand-in for JalnoNix.exe, the suite's main program that JalnoNixService starts (not in this
' repository). It appends the command line it was given to JalnoNix.log beside itself and exits.

Module JalnoNix

    Sub Main()
        ' The service names this exe with a "\" before its file name, so the folder is taken from
        ' the path it was started by.
        Dim ExePath As String = Environment.GetCommandLineArgs()(0).Replace("\"c, IO.Path.DirectorySeparatorChar)
        ' Runs started at the same instant take turns: each retries while another holds the log.
        ' Mono keeps share modes within one process only, so the lock is what makes them wait here.
        Dim Line As Byte() = Text.Encoding.UTF8.GetBytes(Environment.CommandLine & Environment.NewLine)
        Do
            Try
                Using Log As New IO.FileStream(IO.Path.Combine(IO.Path.GetDirectoryName(ExePath), "JalnoNix.log"), _
                        IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)
                    Log.Lock(0, 1)
                    Log.Seek(0, IO.SeekOrigin.End)
                    Log.Write(Line, 0, Line.Length)
                End Using
                Exit Do
            Catch ex As IO.IOException
                Threading.Thread.Sleep(10)
            End Try
        Loop
    End Sub

End Module
