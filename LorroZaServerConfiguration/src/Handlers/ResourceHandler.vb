' Restores resource files and folders from the task's ZIP archive, following the tree under the
' first resources element. Import opens the archive read-only and starts a recursive walk at the
' root, with no parent id and the path "/". At each level the files are unpacked before the
' folders, and each folder recurses with its new id and a longer path. Every file and folder is
' created in its own DataSession, so parents are reloaded by id. Each file's path is recorded on
' the task, and the archive is deleted once the walk finishes.
Imports LorroZa.Core.Resources
Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports Sydatra.Data

Namespace Handlers
    Friend NotInheritable Class ResourceHandler : Inherits ImportHandler

#Region " Constructors "

        Friend Sub New(ByVal task As ImportTask)
            MyBase.New(task)
        End Sub

#End Region

#Region " Methods "

        Friend Overrides Sub PreImport(ByVal root As XElement)
            PreImportCheck("SELECT * FROM [dbo].[Resource]", "Found Resources.")
        End Sub

        Friend Overrides Sub Import(ByVal root As XElement)
            root = root.<resources>.FirstOrDefault
            ' Nothing is imported when the XML has no resources section or no archive path was
            ' given.
            If root Is Nothing OrElse String.IsNullOrWhiteSpace(Me.Task.ZIP_FilePath) Then
                Return
            End If

            Me.AddInfo("Importing Resources ...")

            Using stream = File.Open(Me.Task.ZIP_FilePath, FileMode.Open, FileAccess.Read)
                Using zipFile As New ZipArchive(stream, ZipArchiveMode.Read)
                    Me.UnPackResources(zipFile, root, Nothing, "/")
                End Using
            End Using

            ' The archive is deleted only after both Using blocks close without an exception.
            File.Delete(Me.Task.ZIP_FilePath)
        End Sub

        Private Sub UnPackResources(
            ByVal zip As ZipArchive,
            ByVal parent As XElement,
            ByVal parentID As Guid?,
            ByVal path As String)

            Me.UnPackResourceFiles(zip, parent, parentID, path)
            Me.UnPackResourceFolders(zip, parent, parentID, path)
        End Sub

        Private Sub UnPackResourceFiles(
            ByVal zip As ZipArchive,
            ByVal parent As XElement,
            ByVal parentID As Guid?,
            ByVal path As String)

            For Each e In parent.<file>
                ' Locate the the File from the Archive.
                Dim id As Guid = Guid.Parse(e.@id)
                ' Entries are named by the file's GUID in D format, which is hyphenated with no
                ' braces.
                Dim entryName As String = id.ToString("D")
                Dim entry As ZipArchiveEntry = zip.GetEntry(entryName)

                ' Verify the entry exists.  It must in order to unpack a resource.
                If entry Is Nothing Then Continue For

                Dim name As String = e.@name
                Dim desc As String = GetString(e.<desc>)
                Me.SetAction("Unpacking {0}", name)

                Using New DataSession()
                    ' LoadParent returns Nothing at the root level, which places the file at the
                    ' top of the tree.
                    Dim item As Resource = Resource.CreateFile(Me.LoadParent(parentID), name, desc)
                    item.IsStatic = ParseBoolean(e.@static, False)

                    ' Copy the Entry contents over to the Resource file content
                    ' which will be placed on disk when marked as static.
                    Using fileStream As Stream = entry.Open()
                        item.ReadFrom(fileStream)
                    End Using
                    item.Persist()

                    ' Paths build up from the root, so logo.png inside folder img gives
                    ' "/img/logo.png".
                    Dim resourcePath As String = path & name

                    ' Map the new Resource ID to the path.  This path is 
                    ' referenced by the Rule Scripts to access assets.
                    Me.Task.AddResourcePath(resourcePath, item.Id)
                End Using

            Next
        End Sub

        Private Sub UnPackResourceFolders(
            ByVal zip As ZipArchive,
            ByVal parent As XElement,
            ByVal parentID As Guid?,
            ByVal path As String)

            For Each e In parent.<folder>
                Dim name As String = e.@name
                ' A folder is created even when it holds no files, and its new id becomes the
                ' parent for the recursive call.
                Dim newId As Guid = Me.CreateFolder(name, parentID)
                Me.UnPackResources(zip, e, newId, path & name & "/")
            Next
        End Sub

        Private Function CreateFolder(ByVal name As String, ByVal parentID As Guid?) As Guid
            Using New DataSession()
                Dim item As Resource = Resource.CreateFolder(Me.LoadParent(parentID), name)
                item.Persist()

                Return item.Id
            End Using
        End Function

        ''' <summary>
        ''' Reloads the parent by id in the caller's current session, since each item is created in
        ''' a separate session; a null id stands for the root.
        ''' </summary>
        Private Shared Function LoadParent(ByVal id As Guid?) As Resource
            If Not id.HasValue Then Return Nothing

            Return Resource.Load(id.Value)
        End Function

#End Region

    End Class
End Namespace
