Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Core.Tasks
Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports LorroZa.Core.Files
Imports LorroZa.Services.Storage

Namespace Services.Storage

  ''' <summary>
  ''' Packs an explicit list of file IDs; only the way the file list is loaded differs from the
  ''' folder-based task.
  ''' </summary>
  Friend NotInheritable Class PackFilesTask
    Inherits PackTask

#Region "Constructors"

    Private Sub New()
      MyBase.New()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The returned DTO carries the task Id, which PackTask also uses to name the zip file; the
    ''' zip's path shows up as the "path" tag in the task status.
    ''' </summary>
    Friend Shared Function Run(ByVal req As PackFilesRequest) As TaskDTO
      Dim task As PackFilesTask = New PackFilesTask()
      task.RunTask(AddressOf task.PackFiles, req)
      Return New TaskDTO(task.Id)
    End Function

    'task callback invoked by thread pool.
    Private Sub PackFiles(ByVal state As Object)
      Dim req As PackFilesRequest = DirectCast(state, PackFilesRequest)
      Using New CoreSession()
        ' Files are loaded and packaged inside one session and transaction, so CreatePackage's
        ' permission checks and file reads use the same data scope.
        Using New CoreTransaction()
          Dim files As IList(Of File) = File.List(req.FileIDs)
          Me.CreatePackage(files)
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
