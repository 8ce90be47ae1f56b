Imports Sydatra.Core.Tasks
Imports Sydatra.Services.Tasks.TaskResultCodes
Imports Sydatra.Data
Imports LorroZa.Server.My.Resources
Imports LorroZa.Core
Imports LorroZa.Core.Files
Imports LorroZa.Core.Settings
Imports System.IO
Imports System.IO.Compression

Namespace Services.Storage

  Friend MustInherit Class PackTask
    Inherits Sydatra.Server.Services.Tasks.ServiceTask

#Region "Instance Variables"

    Protected PackagePath As String

#End Region

#Region "Constructors"

    Protected Sub New()
      MyBase.New()
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub OnTaskStatus(ByVal status As Sydatra.Services.Tasks.TaskStatusDTO)
      If (status.Complete AndAlso Not Me.Failed) AndAlso (Not String.IsNullOrWhiteSpace(Me.PackagePath)) Then
        status.Tags("path") = Me.PackagePath
      End If
    End Sub

    'Creates a *.zip file of the specified files:
    Protected Sub CreatePackage(ByVal files As IEnumerable(Of LorroZa.Core.Files.File))
      If (Not files.Any()) Then
        Me.AddWarn(My.Resources.PACK_NO_FILES_FOUND)
        Return
      End If
      'The package is saved in the repository shared folder:
      Me.AddSteps(files.Count())
      Dim zipPath As String = Me.GetPackagePath(Me.Id)
      Dim count As Integer = 0
      Dim canview As Dictionary(Of Integer, Boolean) = New Dictionary(Of Integer, Boolean)()
      Using fstream As FileStream = New FileStream(zipPath, FileMode.Create)
        Using zipstream As ZipArchive = New ZipArchive(fstream, ZipArchiveMode.Create)
          For Each item As LorroZa.Core.Files.File In files
            If Me.AddFile(zipstream, item, canview) Then
              count += 1
            End If
            Me.NextStep(1)
          Next
        End Using
      End Using
      'delete the zip file if no files were added
      If (count = 0) Then
        System.IO.File.Delete(zipPath)
        Me.AddWarn(My.Resources.PACK_NO_FILES_FOUND)
        Return
      End If
      'add a task message with the number of files added
      Me.AddInfo("Added {0} files.", count)
      'only set the path after the file is created so to ensure the file can be downloaded by caller.
      Me.PackagePath = zipPath
    End Sub

    Private Function AddFile(ByVal zip As ZipArchive, ByVal item As LorroZa.Core.Files.File, ByVal cache As Dictionary(Of Integer, Boolean)) As Boolean
      Dim id As Integer? = CType(item, EntityBase).GetParentID()
      If Not id.HasValue Then Return False
      Dim canview As Boolean = False
      If (Not cache.TryGetValue(id.Value, canview)) Then
        If (CType(item, EntityBase).GetParent().ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.Read, Nothing)) Then
          canview = True
        End If
        cache(id.Value) = canview
      End If
      If (Not canview) Then Return False
      Me.SetInfo("Adding '{0}' ...", item.FileName)
      Try
        Using s As Stream = item.ToStream(), d As Stream = zip.CreateEntry(item.FileName).Open()
          s.CopyTo(d)
        End Using
      Catch ex As Exception
        Me.Log.Warn("Failed to add file.", ex)
        Dim warn As Sydatra.Services.Tasks.TaskMessageDTO = Me.CreateWarn("Failed to add: {0}", item.FileName)
        warn.AddWarn(ex.Message)
        Me.AddMessage(warn)
        Return False
      End Try
      Return True
    End Function

    'returns the path of the package zip file (in the repository shared folder)
    Protected Function GetPackagePath(ByVal packageID As Guid) As String
      Dim working As String = Me.GetSharedFolder()
      System.IO.Directory.CreateDirectory(working)
      Return Path.Combine(working, packageID.ToString() + ".zip")
    End Function

    'loads and returns the folder for packaging:
    Protected Function GetSharedFolder() As String
      Dim folder As String
      Using New CoreTransaction()
        folder = SystemSetting.GetSharedFolder()
      End Using
      If String.IsNullOrWhiteSpace(folder) Then
        Me.FailTask(My.Resources.PACK_WORK_DIR_NOT_SET)
      End If
      Return folder
    End Function

#End Region

  End Class

End Namespace
