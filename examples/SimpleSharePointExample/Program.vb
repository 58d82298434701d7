' Example caller of SimpleSharePoint, calling it as its COM clients do:
'   SimpleSharePointExample <siteURL> exists <url>
'   SimpleSharePointExample <siteURL> upload <srcFile> <destUrl> ["Field=Val|F2=V2"]
' The site lives in the folder that SHAREPOINT_ROOT names (stubs/Microsoft.SharePoint.Client).
Module Program
    Sub Main(args As String())
        Dim sp As New SimpleSharePoint.SimpleSharePoint()
        Console.WriteLine("Connect=" & sp.Connect(args(0)))
        If args(1) = "exists" Then
            Console.WriteLine("FileExists=" & sp.FileExists(args(2)) & " FolderExists=" & sp.FolderExists(args(2)))
        ElseIf args.Length > 4 Then
            Console.WriteLine("UploadAndSetData=" & sp.UploadAndSetData(args(2), args(3), args(4)))
        Else
            Try
                sp.UploadFile(args(2), args(3))
                Console.WriteLine("Uploaded " & args(3))
            Catch ex As Exception
                Console.WriteLine("UploadFile=" & ex.Message)
            End Try
        End If
    End Sub
End Module
