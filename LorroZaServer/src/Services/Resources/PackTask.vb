' Packs resources into a zip file in the shared folder as a service task. PackResources fixes the
' package path from the task ID and the download name from the root folder, and adds a step per
' counted resource. It then writes either the whole tree under FolderID or only the selected
' ResourceIDs. PackFolder recurses through subfolders and PackFile writes each file's content. On
' success, OnTaskStatus tags the status with the package name and path.
Imports System.IO
Imports System.IO.Compression
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Resources
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Resources

Namespace Services.Resources
    Friend NotInheritable Class PackTask
        Inherits ResourceTask

#Region " Constructors "

        Private Sub New(ByVal req As PackRequest)
            Me.Request = req
        End Sub

#End Region

#Region " Executes Task "

        Private ReadOnly Request As PackRequest
        Private PackageName As String
        Private PackagePath As String

        Friend Shared Function Run(ByVal req As PackRequest) As TaskDTO
            Dim task As New PackTask(req)
            task.RunTask(AddressOf task.PackResources, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Protected Overrides Sub OnTaskStatus(ByVal status As TaskStatusDTO)
            ' Name and path are tagged only on a completed, non-failed run, and only when they are
            ' set.
            If Not status.Complete OrElse Failed Then Return
            'Success: Tag the download link
            If Not String.IsNullOrWhiteSpace(PackageName) Then
                status.Tags("name") = PackageName
            End If
            If Not String.IsNullOrWhiteSpace(PackagePath) Then
                status.Tags("path") = PackagePath
            End If
        End Sub

        Private Sub PackResources(ByVal state As Object)
            SetInfo("Packing Resources ...")
            Using New DataSession
                'Register Package
                PackagePath = GetPackagePath(Id)
                'Get Package name
                Dim root As Resource = LoadFolder(Request.FolderID)
                If root IsNot Nothing Then
                    ' The download name comes from the root folder's name, or from "Resources"
                    ' when packing starts at the root.
                    PackageName = Application.FormatFileName(root.Name, ".zip")
                Else
                    PackageName = Application.FormatFileName("Resources", ".zip")
                End If
                'Get Total # Files
                AddSteps(GetCount())
                'Create Zip Archive
                Using outStream As New FileStream(PackagePath, FileMode.Create)
                    ' FileMode.Create overwrites any existing file at that path. The zip is
                    ' finished when the Using blocks dispose it, which also happens on the early
                    ' Return below.
                    Using archive As New ZipArchive(outStream, ZipArchiveMode.Create)
                        'Pack Root Folders
                        If Request.ResourceIDs Is Nothing OrElse Request.ResourceIDs.Count = 0 Then
                            ' With no selection, the whole FolderID tree is packed with an empty
                            ' prefix, so its children sit at the archive root and the folder
                            ' itself gets no entry.
                            PackFolder(archive, Request.FolderID, String.Empty)
                            Return
                        End If
                        'Pack Specific Resources
                        PackResources(archive)
                    End Using
                End Using
            End Using
        End Sub

        Private Sub PackResources(ByVal zip As ZipArchive)
            ' Files are packed before folders. Selected files land at the archive root by name,
            ' and selected folders under their name plus "/". IDs that fail to load are skipped in
            ' both passes.
            Dim files As New List(Of Guid)
            Dim folders As New List(Of Guid)
            'Pre-Pack Files and Folders
            For Each resID As Guid In Request.ResourceIDs
                Dim res As Resource = Resource.Load(resID)
                If res Is Nothing Then Continue For
                If res.IsFile Then
                    files.Add(resID)
                Else
                    folders.Add(resID)
                End If
            Next
            'Pack Files
            For Each resID As Guid In files
                Dim file As Resource = Resource.Load(resID)
                If file Is Nothing Then Continue For
                PackFile(zip, file, file.Name)
            Next
            'Pack Folders
            For Each resID As Guid In folders
                Dim folder As Resource = Resource.Load(resID)
                If folder Is Nothing Then Continue For
                PackFolder(zip, resID, folder.Name & PATH_SEP)
            Next
        End Sub

        Private Sub PackFile(ByVal zip As ZipArchive, ByVal file As Resource, ByVal name As String)
            SetAction("Packing {0}", name)
            ' Each file becomes one entry named by its full archive path and advances one step.
            Using stream As Stream = zip.CreateEntry(name).Open
                file.WriteTo(stream)
            End Using
            NextStep(1)
        End Sub

        Private Sub PackFolder(ByVal zip As ZipArchive, ByVal parentID As Guid?, ByVal path As String)
            'Create Folder Entry
            If Not String.IsNullOrWhiteSpace(path) Then
                SetInfo("Packing {0}", path)
                ' A name ending in "/" makes a directory entry. For example, folder Docs holding
                ' a.txt and Img gives entries "Docs/", "Docs/a.txt" and "Docs/Img/".
                zip.CreateEntry(path)
            End If
            'Process Children
            Dim children As IEnumerable(Of Resource) = Resource.GetChildrenOf(parentID)
            For Each child As Resource In children
                If child.IsFile Then
                    PackFile(zip, child, path & child.Name)
                Else
                    PackFolder(zip, child.Id, path & child.Name & PATH_SEP)
                End If
            Next
            ' Each named folder advances one step after its contents; the unnamed root adds none.
            If Not String.IsNullOrWhiteSpace(path) Then NextStep(1)
        End Sub

        Private Function LoadFolder(ByVal id As Guid?) As Resource
            Dim res As Resource = Nothing
            ' Both Nothing and Guid.Empty mean the root, which returns Nothing with no checks.
            If id.HasValue AndAlso id.Value <> Guid.Empty Then
                res = Resource.Load(id.Value)
                If res Is Nothing Then FailTask("Folder not found.")
                If Not res.IsFolder Then FailTask("Resource is not a folder.")
            End If
            Return res
        End Function

        ''' <summary>
        ''' The step total is the resource count under FolderID when nothing is selected, otherwise
        ''' the sum of counts for each selected ID.
        ''' </summary>
        Private Function GetCount() As Integer
            Dim count As Integer = 0
            'Count Everything
            If Request.ResourceIDs Is Nothing OrElse Request.ResourceIDs.Count = 0 Then
                Return count + Resource.GetResourceCount(Request.FolderID)
            End If
            'Count Selected Resources
            For Each resID As Guid In Request.ResourceIDs
                count += Resource.GetResourceCount(resID)
            Next
            Return count
        End Function

#End Region

#Region " Register Package "

        Private Function GetPackagePath(ByVal packageID As Guid) As String
            Dim [shared] As String = GetSharedFolder()
            ' CreateDirectory creates the shared folder if it is missing and does nothing when it
            ' exists.
            Directory.CreateDirectory([shared])
            Return Path.Combine([shared], packageID.ToString & ".zip")
        End Function

        Private Function GetSharedFolder() As String
            Dim [shared] As String
            ' The setting is read in its own short transaction.
            Using New CoreTransaction
                [shared] = SystemSetting.GetSharedFolder
            End Using
            If String.IsNullOrWhiteSpace([shared]) Then
                FailTask("Application work directory is not set.")
            End If
            Return [shared]
        End Function

#End Region

    End Class
End Namespace
