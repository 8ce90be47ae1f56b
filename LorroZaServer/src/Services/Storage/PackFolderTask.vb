Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Core.Tasks
Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports LorroZa.Core.Files
Imports LorroZa.Services.Storage

Namespace Services.Storage

  ''' <summary>
  ''' Packs the files that File.List returns for a folder, identified by both the folder ID and the
  ''' parent ID.
  ''' </summary>
  Friend NotInheritable Class PackFolderTask
    Inherits PackTask

#Region "Constructors"

    Private Sub New()
      MyBase.New()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The returned DTO holds the task Id, and the zip is named "&lt;Id&gt;.zip". OnTaskStatus adds
    ''' its path only once the task completes without failing.
    ''' </summary>
    Friend Shared Function Run(ByVal req As PackFolderRequest) As TaskDTO
      Dim task As PackFolderTask = New PackFolderTask()
      task.RunTask(AddressOf task.PackFolder, req)
      Return New TaskDTO(task.Id)
    End Function

    'task callback invoked by thread pool.
    Private Sub PackFolder(ByVal state As Object)
      Dim req As PackFolderRequest = DirectCast(state, PackFolderRequest)
      Using New CoreSession()
        Using New CoreTransaction()
          ' If this list is empty, or the caller cannot read any of the files, CreatePackage adds
          ' a warning and leaves no zip behind.
          Dim files As IList(Of File) = File.List(req.FolderID, req.ParentID)
          Me.CreatePackage(files)
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
