Imports System.IO
Imports Xunit

' Each test gets a site folder of its own, named by SHAREPOINT_ROOT, holding /sites/a.
Public Class SharePointTests
    Implements IDisposable
    ''' <summary>
    ''' Each instance gets its own root folder, named by a GUID in "N" format (32 hex digits, no
    ''' dashes), and xUnit builds a new instance for every test, so no two tests share files.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "sp" & Guid.NewGuid().ToString("N"))
    Private ReadOnly src As String = Path.Combine(root, "src.txt")
    Private ReadOnly sp As New SimpleSharePoint.SimpleSharePoint()

    ''' <summary>
    ''' SHAREPOINT_ROOT is set before Connect is called.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(root, "sites", "a"))
        File.WriteAllText(src, "hello")
        Environment.SetEnvironmentVariable("SHAREPOINT_ROOT", root)
        Assert.True(sp.Connect("http://sp.local/sites/a"))
    End Sub

    ''' <summary>
    ''' Deletes the whole tree recursively, including files the test uploaded.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Maps a server-relative path to disk: "/sites/a/z.txt" is trimmed to "sites/a/z.txt", then
    ''' its slashes become the platform separator under root.
    ''' </summary>
    Private Function Local(url As String) As String
        Return Path.Combine(root, url.Trim("/"c).Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    <Fact>
    Public Sub ExistsTellsWhatIsThere()
        Assert.True(sp.FolderExists("http://sp.local/sites/a"))
        ' A URL with only the host counts as a folder.
        Assert.True(sp.FolderExists("http://sp.local"))
        Assert.False(sp.FolderExists("/sites/b"))
        Assert.True(sp.FileExists("/src.txt"))
        Assert.False(sp.FileExists("http://sp.local/sites/a/none.txt"))
    End Sub

    <Fact>
    Public Sub UploadFileCreatesMissingFolders()
        sp.UploadFile(src, "http://sp.local/sites/a/Docs/2024/x.txt")
        Assert.Equal("hello", File.ReadAllText(Local("/sites/a/Docs/2024/x.txt")))
        ' Neither "new" nor any other parent folder exists before this upload.
        sp.UploadFile(src, "/new/y.txt")
        Assert.True(File.Exists(Local("/new/y.txt")))
    End Sub

    <Fact>
    Public Sub UploadAndSetDataStoresFields()
        Assert.Equal("", sp.UploadAndSetData(src, "/sites/a/Docs/y.txt", "Title=Bob|Doc Type=Invoice"))
        ' The field name's space must be stored as _x0020_.
        Assert.Equal({"Title=Bob", "Doc_x0020_Type=Invoice"}, File.ReadAllLines(Local("/sites/a/Docs/y.txt.fields")))

        ' A pair with no "=" still uploads and returns "", but writes no .fields file.
        Assert.Equal("", sp.UploadAndSetData(src, "/sites/a/z.txt", "NoEquals"))
        Assert.True(File.Exists(Local("/sites/a/z.txt")))
        Assert.False(File.Exists(Local("/sites/a/z.txt.fields")))

        Assert.EndsWith(" File: /sites/a/w.txt", sp.UploadAndSetData(Path.Combine(root, "missing.txt"), "/sites/a/w.txt", "Title=Bob"))
        Assert.Equal("Not Connected to SharePoint", New SimpleSharePoint.SimpleSharePoint().UploadAndSetData(src, "/x.txt", ""))

        ' An upload that fails (here onto a folder) leaves the source file free.
        Assert.NotEqual("", sp.UploadAndSetData(src, "/sites/a", "Title=Bob"))
        ' Opening with FileShare.None throws if any handle to src is still open.
        File.Open(src, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
    End Sub
End Class
