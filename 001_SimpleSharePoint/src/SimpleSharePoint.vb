' Wraps the SharePoint client object model for COM callers: it connects to a site, checks whether
' files and folders exist, uploads local files and writes metadata fields onto them. Connect must
' run first, because it sets the ClientContext that every other method uses. Paths pass through
' GetRelativePath to become server-relative before any lookup. Uploads first call
' EnsureParentFolder, which climbs to the nearest existing folder and creates the missing ones,
' and then stream the file with SaveBinaryDirect. UploadAndSetData then reloads the uploaded file
' and writes each field in its own request.
Imports System.IO
Imports Microsoft.SharePoint.Client
Imports SimpleSharePoint.Auth

<ComClass(SimpleSharePoint.ClassId, SimpleSharePoint.InterfaceId, SimpleSharePoint.EventsId)> _
Public Class SimpleSharePoint
    ' GUIDs of class, interface and events interface. 
   Public Const ClassId As String = "e4272916-b827-4122-bd3b-46f87eead497" 
   Public Const InterfaceId As String = "38310a57-4e67-4cbf-8c45-7ddd9a8cea40" 
   Public Const EventsId As String = "4f06b94b-9194-48bb-aca0-251503379e23" 


    ''' <summary>
    ''' Nothing until Connect succeeds. It is public, so callers can read or replace it.
    ''' </summary>
    Public ClientContext As ClientContext
    Private SiteBase As String

    Public Function Connect(siteURL As String) As Boolean
        Try
            If siteURL.IndexOf("://") > 0 AndAlso siteURL.IndexOf("/", siteURL.IndexOf("://") + 4) > 0 Then
                SiteBase = siteURL.Substring(0, siteURL.IndexOf("/", siteURL.IndexOf("://") + 4))
            Else
                SiteBase = siteURL
            End If

            'Try modern send with URL credentials
            Try
                ClientContext = ClaimClientContext.GetAuthenticatedContext(siteURL)       'grabs SharePoint ClientContext object and wraps with a provider serverContext for SharePoint 2016 to work correctly.
            Catch ex As Exception
                ' The ClientContext constructor makes no network call, so Connect can return True
                ' here even when the site cannot be reached.
                ClientContext = New ClientContext(siteURL)  'OLD method, relying on Credentials being set.   This WILL fail with Windows Authentication enabled SharePoint 2016
            End Try

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Load only queues the request; ExecuteQuery sends it. A missing file, a bad URL or a Nothing
    ''' context all end in the Catch and give False.
    ''' </summary>
    Public Function FileExists(fileUrl As String) As Boolean
        Try
            fileUrl = GetRelativePath(fileUrl)
            Dim spFile = ClientContext.Web.GetFileByServerRelativeUrl(fileUrl)
            ClientContext.Load(spFile)
            ClientContext.ExecuteQuery()
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function FolderExists(folderUrl As String) As Boolean
        Try
            folderUrl = GetRelativePath(folderUrl)
            Dim spFolder = ClientContext.Web.GetFolderByServerRelativeUrl(folderUrl)
            ClientContext.Load(spFolder)
            ClientContext.ExecuteQuery()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure; EnsureParentFolder reads Nothing as "folder does not exist".
    ''' </summary>
    Private Function GetFolder(folderUrl As String) As Folder
        Try
            folderUrl = GetRelativePath(folderUrl)
            Dim spFolder = ClientContext.Web.GetFolderByServerRelativeUrl(folderUrl)
            ClientContext.Load(spFolder)
            ClientContext.ExecuteQuery()
            Return spFolder
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure, the same way GetFolder does.
    ''' </summary>
    Private Function GetFile(fileUrl As String) As Microsoft.SharePoint.Client.File
        Try
            fileUrl = GetRelativePath(fileUrl)
            Dim spFile = ClientContext.Web.GetFileByServerRelativeUrl(fileUrl)
            ClientContext.Load(spFile)
            ClientContext.ExecuteQuery()
            Return spFile
        Catch
            Return Nothing
        End Try
    End Function

    Private Function GetFileFolder(fileUrl As String) As String
        fileUrl = GetRelativePath(fileUrl)
        ' For "/sites/a/doc.txt", split is 9 and the result is "/sites/a/". When split is 3 or
        ' less, as in "/a.txt", the path comes back unchanged.
        Dim split As Integer = fileUrl.LastIndexOf("/") + 1
        If split > 3 Then
            Return fileUrl.Substring(0, split)
        Else
            Return fileUrl
        End If
    End Function

    Private Function GetRelativePath(FolderPath As String) As String
        If FolderPath.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
            FolderPath = FolderPath.Substring(FolderPath.IndexOf("//") + 2)
            FolderPath = If(FolderPath.IndexOf("/") < 0, "/", FolderPath.Substring(FolderPath.IndexOf("/")))
        End If

        Return FolderPath
    End Function

    Private Function EnsureParentFolder(destinUrl As String) As Folder
        Dim folderUrl As String = GetFileFolder(destinUrl)  'now just the folder
        folderUrl = GetRelativePath(folderUrl)

        Dim i As Integer = 1
        Dim existingParent As String = folderUrl
        Dim ParentFolder As Folder = GetFolder(folderUrl)
        Dim localParentPath As String = ""

        If ParentFolder IsNot Nothing Then Return ParentFolder

        ' Climbs one segment per pass. For "/sites/a/b/c/", the first pass only drops the trailing
        ' slash, and later passes give "/sites/a/b", then "/sites/a", and so on. The loop stops
        ' when a folder is found or when only the leading slash is left (i = 0).
        While i > 0 And ParentFolder Is Nothing
            i = existingParent.LastIndexOf("/")
            If i > 0 Then
                ' existingParent is always a prefix of folderUrl, so cutting folderUrl at i
                ' matches cutting existingParent.
                existingParent = folderUrl.Substring(0, i)
            End If

            ParentFolder = GetFolder(existingParent)
        End While

        If ParentFolder Is Nothing Then
            ParentFolder = ClientContext.Web.GetFolderByServerRelativeUrl("/")
            If ParentFolder Is Nothing Then
                Throw New Exception("Could not connect to server root folder")
            End If
        End If

        ' If "/sites/a/b" exists, the remainder of "/sites/a/b/c/" is "/c/", which is trimmed to
        ' "c" below. When i is 0, the whole path is created under the root.
        If i > 0 Then
            localParentPath = folderUrl.Replace(existingParent, "")
        Else
            localParentPath = folderUrl
        End If

        If localParentPath.StartsWith("/") Then
            localParentPath = localParentPath.Substring(1)
        End If

        If localParentPath.EndsWith("/") Then
            localParentPath = localParentPath.Substring(0, localParentPath.Length - 1)
        End If

        For Each subfolder As String In localParentPath.Split("/"c)
            If subfolder.Length > 0 Then
                ' Each Add is nested under the folder made just before it. All the Adds are queued
                ' and sent by the single ExecuteQuery after the loop.
                ParentFolder = ParentFolder.Folders.Add(subfolder)
                ParentFolder.Update()
            End If
        Next

        ClientContext.ExecuteQuery()
        Return ParentFolder
    End Function

    ''' <summary>
    ''' Throws on failure, while UploadAndSetData returns message text instead.
    ''' </summary>
    Public Sub UploadFile(SrcFile As String, DestUrl As String)
        If ClientContext Is Nothing Then Throw New Exception("Not Connected to SharePoint")

        DestUrl = GetRelativePath(DestUrl)

        EnsureParentFolder(DestUrl)
        ClientContext.PendingRequest.RequestExecutor.WebRequest.KeepAlive = False
        ClientContext.ExecuteQuery()

        ' RequestTimeout is in milliseconds.
        ClientContext.RequestTimeout = 36000000 '10 hour timeout, just to be safe

        ' FileMode.Open throws if the source is missing. The Finally closes the stream even when
        ' the upload fails.
        Dim fs As New FileStream(SrcFile, FileMode.Open)
        Try
            ' The last argument allows an existing file at DestUrl to be overwritten.
            Microsoft.SharePoint.Client.File.SaveBinaryDirect(ClientContext, DestUrl, fs, True)
        Finally
            fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" on success, or otherwise a message naming DestUrl.
    ''' </summary>
    Public Function UploadAndSetData(SrcFile As String, DestUrl As String, FieldVals As String) As String
        If ClientContext Is Nothing Then Return "Not Connected to SharePoint"
        If SrcFile.Length = 0 Then Return "Missing Source File Parameter"
        If DestUrl.Length = 0 Then Return "Missing Destination URL Parameter"

        Dim errorText As String
        Dim nextFileField As String()
        Dim ParentFolder As Folder
        Dim uploadedFile As Microsoft.SharePoint.Client.File
        Try
            ParentFolder = EnsureParentFolder(DestUrl)
            If ParentFolder Is Nothing Then Throw New Exception("Could Not Create Parent Folder: " + DestUrl)

            ' UploadFile calls EnsureParentFolder again, which finds the folder made on the line
            ' above.
            UploadFile(SrcFile, DestUrl)

            'get the uploaded file
            uploadedFile = GetFile(DestUrl)
            ClientContext.Load(uploadedFile)
            ClientContext.ExecuteQuery()

            Dim AllNewVals As String()
            ' "Title=Report|Doc Type=X" sets the fields "Title" and "Doc_x0020_Type". Only the
            ' text between the first and second "=" is used as the value.
            AllNewVals = Split(FieldVals, "|")

            For Each newVal In AllNewVals
                If newVal.Contains("=") Then
                    nextFileField = Split(newVal, "=")
                    nextFileField(0) = nextFileField(0).Replace(" ", "_x0020_")
                    ' Each field is sent on its own, so a bad field name is skipped without
                    ' stopping the fields after it.
                    Try
                        uploadedFile.ListItemAllFields.Item(nextFileField(0)) = nextFileField(1)
                        uploadedFile.ListItemAllFields.Update()
                        ClientContext.ExecuteQuery()
                    Catch partEx As Exception
                    End Try
                End If
            Next

            Return ""
        Catch ex As Exception
            errorText = ex.Message + " File: " + DestUrl
        End Try
        Return errorText
    End Function

End Class
