' Stand-in for JalnoNix.exe, the suite's main program that JalnoNixService starts (not in this
' repository). It appends the command line it was given to JalnoNix.log beside itself and exits.

Module JalnoNix

    Sub Main()
        ' The service names this exe with a "\" before its file name, so the folder is taken from
        ' the path it was started by.
        Dim ExePath As String = Environment.GetCommandLineArgs()(0).Replace("\"c, IO.Path.DirectorySeparatorChar)
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetDirectoryName(ExePath), "JalnoNix.log"), _
            Environment.CommandLine & Environment.NewLine)
    End Sub

End Module
